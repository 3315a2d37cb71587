/*
 * Renders a two-dimensional array of nullable numbers as a bitmap chart through an IChartScale. It
 * draws either flat blocks, one per sample, or a smooth contour surface interpolated between
 * samples. Create checks the arguments, sends contour charts to CreateContour2 and all other types
 * to CreateBlock2, and can then lay a dotted grid over the result with DrawGrid. When the array
 * has more samples than the pixels allow, each method halves the number of samples it keeps until
 * every kept sample or cell gets at least one pixel. The fast versions fill a raw BGRA buffer and
 * stretch it to the requested size, while CreateContour draws blue-coded gradients and then remaps
 * them to scale colors.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;

namespace Chart2D
{
    /// <summary>
    /// 2次元チャート図の作成を行います。
    /// </summary>
    public static class Chart2DCreator
    {
        // 画像生成の制限(理論的には 65535まで可, 4K = 3840 x 2160)
        private const int MaxPixelWidth = 3840;
        /// <summary>
        /// Every public method here checks width and height against these caps, so both must lie
        /// between 1 and the cap.
        /// </summary>
        private const int MaxPixelHeight = 2160;


        /// <summary>
        /// チャート図を作成します。
        /// </summary>
        /// <typeparam name="T">2次元配列によるデータの型を指定。</typeparam>
        /// <param name="scale">等高線の色マップを指定。</param>
        /// <param name="type">チャートのタイプを指定。</param>
        /// <param name="width">チャートの幅を指定。</param>
        /// <param name="height">チャートの高さを指定。</param>
        /// <param name="values">チャート化するデータを指定。</param>
        /// <param name="grid">グリッド線の色を指定。</param>
        public static Image Create<T>(IChartScale scale, ChartType type, int width, int height, T?[,] values, Color grid)
            where T : struct, IConvertible
        {
            if (null == scale)
                throw new ArgumentNullException("scale");

            if (width <= 0 || MaxPixelWidth < width)
                throw new ArgumentOutOfRangeException("width");

            if (height <= 0 || MaxPixelHeight < height)
                throw new ArgumentOutOfRangeException("height");

            if (null == values)
                throw new ArgumentNullException("values");

            Image image;
            // Any value other than Contour, including an undefined enum value, falls through to
            // the block chart.
            switch (type)
            {
                case ChartType.Contour:
                    { image = CreateContour2<T>(scale, width, height, values); break; }
                default:
                    { image = CreateBlock2<T>(scale, width, height, values); break; }
            }

            // A grid is drawn only for a color that is not Color.Empty and has nonzero alpha, so
            // passing either of those turns the grid off.
            if (Color.Empty != grid && 0 < grid.A)
            {
                int xn = values.GetLength(0);
                int yn = values.GetLength(1);

                // A contour chart has xn-1 cells between xn samples, so 3 sample columns give 2
                // divisions and 3 vertical lines. A block chart gets one division per sample.
                switch (type)
                {
                    case ChartType.Contour:
                        {
                            DrawGrid(image, grid, xn - 1, yn - 1);
                            break;
                        }
                    default:
                        {
                            DrawGrid(image, grid, xn, yn);
                            break;
                        }
                }
            }

            return image;
        }


        /// <summary>
        /// 指定されたデータによりLUTのスケールに従って、値による矩形塗りつぶし画像を作成します。
        /// </summary>
        /// <typeparam name="T">2次元配列によるデータの型を指定。</typeparam>
        /// <param name="scale">色変換を行うカラーリングスケールを指定。</param>
        /// <param name="width">画像の横のピクセル数を指定。</param>
        /// <param name="height">画像の縦のピクセル数を指定。</param>
        /// <param name="values">色付け対象のデータを指定。</param>
        public static Image CreateBlock<T>(IChartScale scale, int width, int height, T?[,] values)
            where T : struct, IConvertible
        {
            if (null == scale)
                throw new ArgumentNullException("scale");

            if (width <= 0 || MaxPixelWidth < width)
                throw new ArgumentOutOfRangeException("width");

            if (height <= 0 || MaxPixelHeight < height)
                throw new ArgumentOutOfRangeException("height");

            if (null == values)
                throw new ArgumentNullException("values");

            // The elapsed time is only written to the debug output at the end of the method.
            Stopwatch sw = Stopwatch.StartNew();

            // 引数がnullチェック済みによりLengthプロパティのチェックは省略
            int rowlength = values.GetLength(0);
            int columnlength = values.GetLength(1);

            //画像のサイズを縮めることでパディング対応
            int dx = rowlength;
            int dy = columnlength;
            while (width < dx) dx /= 2;
            while (height < dy) dy /= 2;
            // dx is halved until it fits within width, xstep then spaces the chosen samples, and
            // blockwidth is each block's share of the pixels. Example: 10 columns and width 4 give
            // dx 10, then 5, then 2, so xstep is 5 and blockwidth is 2, and samples 0 and 5 are
            // drawn as blocks 2 pixels wide.
            int xstep = rowlength / dx;
            int ystep = columnlength / dy;
            int blockwidth = width / dx;
            int blockheight = height / dy;

            // ビットマップの作成
            Bitmap bmp = new Bitmap(dx * blockwidth + 1, dy * blockheight + 1);
            // The bitmap is dx*blockwidth+1 by dy*blockheight+1 pixels, which can be smaller than
            // the requested size, and it is returned as it is, without stretching.
            Graphics gra = Graphics.FromImage(bmp);
            gra.SmoothingMode = SmoothingMode.AntiAlias;

            // 矩形塗りつぶし
            for (int iy = 0; iy < dy; iy++)
            {
                for (int ix = 0; ix < dx; ix++)
                {
                    int x = ix * blockwidth;
                    int y = iy * blockheight;

                    // Block (ix, iy) shows only the single sample at (ix*xstep, iy*ystep). The
                    // samples skipped in between are not averaged in.
                    T? value = values[ix * xstep, iy * ystep];

                    // A null sample leaves its block unpainted, so the bitmap's initial pixels
                    // show through.
                    if (null == value)
                        // 次の列
                        continue;

                    // カラースケールから色を抽出
                    Color color = scale.GetColor(value.Value.ToDouble(null));

                    // 色の塗りつぶし
                    using (SolidBrush brush = new SolidBrush(color))
                        gra.FillRectangle(brush, x, y, blockwidth, blockheight);
                }
            }

            gra.Dispose();

            Debug.WriteLine("block chart create time = " + sw.ElapsedMilliseconds);

            return bmp;
        }


        /// <summary>
        /// CreateBlock()の高速化実験バージョン
        /// </summary>
        public static Image CreateBlock2<T>(IChartScale scale, int width, int height, T?[,] values)
            where T : struct, IConvertible
        {
            if (null == scale)
                throw new ArgumentNullException("scale");

            if (width <= 0 || MaxPixelWidth < width)
                throw new ArgumentOutOfRangeException("width");

            if (height <= 0 || MaxPixelHeight < height)
                throw new ArgumentOutOfRangeException("height");

            if (null == values)
                throw new ArgumentNullException("values");

            int rowlength = values.GetLength(0);
            int columnlength = values.GetLength(1);
            // Empty dimensions are rejected here, because the halving loops below divide by dx and
            // dy.
            if (0 == rowlength || 0 == columnlength)
                throw new ArgumentNullException("values");

            Stopwatch sw = Stopwatch.StartNew();

            int blockwidth;
            int blockheight;

            int xstep = 1;
            int ystep = 1;

            int dx = rowlength;
            int dy = columnlength;
            // Each pass halves the number of samples kept and doubles the step between them, until
            // each kept sample gets at least one pixel. Example: 10 columns and width 4: 4/10 is
            // 0, so dx becomes 5 and xstep 2; 4/5 is 0, so dx becomes 2 and xstep 4; 4/2 gives
            // blockwidth 2, and samples 0 and 4 are drawn.
            while (true)
            {
                blockwidth = width / dx;
                if (0 < blockwidth)
                    break;

                dx /= 2;
                xstep *= 2;
            }

            while (true)
            {
                blockheight = height / dy;
                if (0 < blockheight)
                    break;

                dy /= 2;
                ystep *= 2;
            }

            // The intermediate image is only as large as the whole blocks need, 4 pixels wide in
            // the example above. It is stretched to width by height at the end.
            int blockImageWidth = dx * blockwidth;
            int blockImageHeight = dy * blockheight;

            PixelFormat format = PixelFormat.Format32bppArgb; //フォーマットを32bit ARGBに指定
            int bytesPerPixel = 4;                            //ビットマップ1pxのByte数

            //画像作成
            Bitmap blockimage = new Bitmap(blockImageWidth, blockImageHeight, format);
            try
            {
                // Locking with the same 32bppArgb format gives four bytes per pixel in B, G, R, A
                // order. Each row takes Stride bytes, because rows may be padded.
                BitmapData bmpDat = blockimage.LockBits(new Rectangle(0, 0, blockImageWidth, blockImageHeight), ImageLockMode.WriteOnly, format);
                try
                {
                    byte[] fillbuf = new byte[bmpDat.Stride * blockImageHeight]; //バッファのサイズは Stride(左右マージン込みの1行分のサイズ)
                    // The whole buffer is written back below, so the bytes for blocks left
                    // unpainted come from this initial copy.
                    Marshal.Copy(bmpDat.Scan0, fillbuf, 0, fillbuf.Length);      //ピクセル情報を配列にコピー(BGRA順)

                    // 各行
                    for (int iy = 0; iy < dy; iy++)
                    {
                        int by = iy * ystep;

                        // 各列
                        for (int ix = 0; ix < dx; ix++)
                        {
                            // Block (ix, iy) takes the sample at (ix*xstep, iy*ystep), for example
                            // columns 0 and 4 when xstep is 4.
                            int bx = ix * xstep;

                            T? value = values[bx, by];
                            if (null == value)
                                // 欠測値の場合、色を塗らない
                                continue;

                            // カラースケールから色を抽出
                            Color color = scale.GetColor(value.Value.ToDouble(null));

                            //ブロック内
                            for (int h = 0; h < blockheight; h++)
                            {
                                int y = iy * blockheight + h;

                                for (int w = 0; w < blockwidth; w++)
                                {
                                    int x = ix * blockwidth + w;

                                    // This is the byte offset of pixel (x, y). Example: a
                                    // 4-pixel-wide image has a Stride of 16, so pixel (2, 1)
                                    // starts at byte 16 + 8 = 24.
                                    int i = y * bmpDat.Stride + x * bytesPerPixel;
                                    fillbuf[i + 0] = color.B;    // B
                                    fillbuf[i + 1] = color.G;    // G
                                    fillbuf[i + 2] = color.R;    // R
                                    // The scale color's own alpha is ignored, and painted blocks
                                    // are always written fully opaque.
                                    fillbuf[i + 3] = 255;        // A(不透明)
                                }
                            }
                        }
                    }

                    // The buffer must be copied back before UnlockBits, or the writes never reach
                    // the bitmap.
                    Marshal.Copy(fillbuf, 0, bmpDat.Scan0, fillbuf.Length);  //配列のデータをビットマップに転送
                }
                finally
                {
                    blockimage.UnlockBits(bmpDat);
                }
            }
            catch (Exception)
            {
                // On failure the intermediate bitmap is released and the exception is rethrown. On
                // success it is released in the finally block below, after stretching.
                blockimage.Dispose();
                throw;
            }

            // 目的のサイズに変換
            Bitmap bitmap = new Bitmap(width, height);
            Graphics gra = Graphics.FromImage(bitmap);
            try
            {
                gra.InterpolationMode = InterpolationMode.Low;
                // Low interpolation stretches the intermediate image to exactly the requested
                // size. Example: width 5 with two 2-pixel blocks stretches 4 pixels to 5.
                gra.DrawImage(blockimage, 0, 0, width, height);
            }
            catch (Exception)
            {
                bitmap.Dispose();
                throw;
            }
            finally
            {
                gra?.Dispose();
                blockimage?.Dispose();
            }

            Debug.WriteLine("block chart create time = " + sw.ElapsedMilliseconds);

            return bitmap;
        }


        /// <summary>
        /// 指定されたデータによりLUTのスケールに従って、等高線画像を作成します。
        /// </summary>
        /// <typeparam name="T">2次元配列によるデータの型を指定。</typeparam>
        /// <param name="scale">色変換を行うカラーリングスケールを指定。</param>
        /// <param name="width">画像の横のピクセル数を指定。</param>
        /// <param name="height">画像の縦のピクセル数を指定。</param>
        /// <param name="values">色付け対象のデータを指定。</param>
        public static Image CreateContour<T>(IChartScale scale, int width, int height, T?[,] values)
            where T : struct, IConvertible
        {
            if (null == scale)
                throw new ArgumentNullException("scale");

            if (width <= 0 || MaxPixelWidth < width)
                throw new ArgumentOutOfRangeException("width");

            if (height <= 0 || MaxPixelHeight < height)
                throw new ArgumentOutOfRangeException("height");

            if (null == values)
                throw new ArgumentNullException("values");

            Stopwatch sw = Stopwatch.StartNew();

            // 等高線のベース画像を作成
            int xn = values.GetLength(0);
            int yn = values.GetLength(1);

            // 最低(2,2)を要求する
            if (2 > xn || 2 > yn)
                throw new ArgumentOutOfRangeException("values");

            // With more cells than pixels only every second sample is used, then every fourth, and
            // so on, as in CreateContour2; xn and yn become the samples used.
            int xskip = 1;
            int yskip = 1;
            while (width < (xn - 1) / xskip) xskip *= 2;
            while (height < (yn - 1) / yskip) yskip *= 2;
            // More cells than pixels double the skip, as in CreateContour2, and xn and yn become
            // the number of samples used. Example: 11 samples and width 4: 10 > 4, so the skip is
            // 2; 5 > 4, so the skip is 4; 2 ≤ 4, so xn becomes 10/4+1 = 3, using indices 0, 4 and
            // 8.
            xn = (xn - 1) / xskip + 1;
            yn = (yn - 1) / yskip + 1;

            // xstep is each cell's width in pixels. Example: width 4 with 2 cells gives 2.
            int xstep = width / (xn - 1);
            int ystep = height / (yn - 1);

            int w = xstep * (xn - 1);
            int h = ystep * (yn - 1);

            // The base image is one pixel wider and taller than the cells, so the last sample row
            // and column land on pixels. This size is also the size of the returned chart.
            Bitmap typeImage = new Bitmap(w + 1, h + 1);
            Graphics g = Graphics.FromImage(typeImage);
            g.SmoothingMode = SmoothingMode.AntiAlias;

            for (int row = 0; row < yn - 1; row++)
            {
                for (int column = 0; column < xn - 1; column++)
                {
                    // 矩形の四隅の値
                    T?[] valueArray = new T?[] { values[column * xskip, row * yskip], values[(column + 1) * xskip, row * yskip], values[(column + 1) * xskip, (row + 1) * yskip], values[column * xskip, (row + 1) * yskip] };

                    // The corners are listed clockwise from top-left, the same order as the
                    // corners of the rectangle path, so each SurroundColors entry colors its own
                    // corner. If any corner is null, the cell is skipped.
                    if (valueArray.Contains(null))
                        // 欠測のある矩形は処理しない
                        continue;

                    double[] src = Array.ConvertAll(valueArray, v => v.Value.ToDouble(null));

                    // 矩形の座標
                    int x = (column * xstep) - 1;
                    // The rectangle starts one pixel up and left and is one pixel larger than the
                    // cell, so neighboring cells overlap and leave no gaps between them.
                    int y = (row * ystep) - 1;
                    int rectw = xstep + 1;
                    int recth = ystep + 1;

                    // グラデーション矩形を作成
                    GraphicsPath gp = new GraphicsPath();
                    gp.AddRectangle(new Rectangle(x, y, rectw, recth));
                    PathGradientBrush pgb = new PathGradientBrush(gp);
                    // The brush uses blue levels from GetContourBaseColor rather than final
                    // colors, so the gradient blends a single value channel. The center takes the
                    // level of the average of the four corner values.
                    pgb.SurroundColors = Array.ConvertAll(src, (v) => GetContourBaseColor(v, scale));
                    pgb.CenterColor = GetContourBaseColor(src.Average(), scale);
                    // Filling the whole image with a path gradient brush paints only inside its
                    // path, so each pass colors just this one cell.
                    g.FillRectangle(pgb, 0, 0, typeImage.Width, typeImage.Height);
                    pgb.Dispose();
                    gp.Dispose();
                }
            }
            g.Dispose();

            Debug.WriteLine("base contour create time =" + sw.ElapsedMilliseconds);
            sw.Restart();

            // 青成分の濃淡で描いたベース画像を、カラーマップにより実際の色に置き換える
            ColorMap[] maps = GetExchangeColorMaps(scale);
            // ExchangeColor disposes typeImage and returns a new image of the same size.
            Image chartImage = ExchangeColor(typeImage, maps);

            Debug.WriteLine("contour exchange color time = " + sw.ElapsedMilliseconds);

            return chartImage;
        }


        /// <summary>
        /// 等高線用のベース画像の色を取得します。
        /// </summary>
        private static Color GetContourBaseColor(double value, IChartScale scale)
        {
            // 色を抽出
            double min = scale.Minimum;
            double max = scale.Maximum;
            double span = max - min;
            // The value is placed on the scale's range as a fraction, and a zero span gives 0
            // instead of dividing by zero. Values outside the range are clamped to 0 or 1.
            double spanValue = (0d == span) ? 0d : (value - min) / span;

            // ガード
            if (spanValue < 0d)
                spanValue = 0d;
            else if (1d < spanValue)
                spanValue = 1d;

            // With this overload red and green stay 0 and alpha is 255, so only the blue level
            // carries the value. Example: range 0..100 and value 25 give 0.25, and 255 × 0.25 =
            // 63.75 is cut to blue 63.
            Color result = Color.FromArgb(0, 0, (int)(255d * spanValue));

            return result;
        }


        /// <summary>
        /// 指定されたカラースケールから色変換マップの配列を作成して返します。
        /// </summary>
        /// <param name="scale">色変換を行うカラースケールを指定。</param>
        private static ColorMap[] GetExchangeColorMaps(IChartScale scale)
        {
            // ガード
            if (null == scale)
                throw new ArgumentNullException("scale");

            // ColorCount must lie in 2..256, since steps is used as a divisor and there are only
            // 256 blue levels.
            if (scale.ColorCount < 2 || 256 < scale.ColorCount)
                throw new ArgumentOutOfRangeException("scale");

            // rgb値でのスケールを、実際の値で対応するように分割する。
            int steps = scale.ColorCount - 1;

            double min = scale.Minimum;
            double span = scale.Maximum - min;

            double t;
            double d;

            ColorMap[] maps = new ColorMap[256];
            for (int i = 0; i <= 255; i++)
            {
                t = (i / 255.0d);
                // Each of the 256 blue levels is snapped to the nearest of ColorCount evenly
                // spaced positions, so the contour shows ColorCount flat bands. Example:
                // ColorCount 7 gives 6 steps; level 128 gives 128/255 × 6 ≈ 3.01, which rounds to
                // 3, so t is 0.5 and the value is min + span/2.
                t = Math.Round(steps * t, MidpointRounding.AwayFromZero) / steps;
                d = min + (span * t);

                ColorMap map = new ColorMap();
                // OldColor must match the opaque pure-blue pixels made by GetContourBaseColor
                // exactly, or the remap does not apply to them.
                map.OldColor = Color.FromArgb(0, 0, i);
                map.NewColor = scale.GetColor(d);

                maps[i] = map;
            }

            return maps;
        }


        /// <summary>
        /// 指定された色置換マップにより、指定された画像で色を置換します。
        /// </summary>
        /// <param name="src">置換対象のイメージを指定。</param>
        /// <param name="map">色置換マップを指定。</param>
        private static Image ExchangeColor(Image src, params ColorMap[] map)
        {
            // ガード
            if (null == src)
                throw new ArgumentNullException("src");

            if (map.Length == 0)
                throw new ArgumentException("map");

            // 作成
            Image dest = new Bitmap(src.Width, src.Height);

            // 置換
            Graphics g = Graphics.FromImage(dest);
            ImageAttributes ia = new ImageAttributes();
            // The remap table swaps each source pixel that matches an OldColor for its NewColor
            // while drawing onto dest. Pixels that match nothing are drawn unchanged.
            ia.SetRemapTable(map);

            g.DrawImage(src, new Rectangle(0, 0, src.Width, src.Height),
                0, 0, src.Width, src.Height, GraphicsUnit.Pixel, ia);

            g.Dispose();
            ia.Dispose();

            // 後処理
            src.Dispose();

            // src has been disposed by now, so callers must not use the image they passed in.
            return dest;
        }

        /// <summary>
        /// CreateContour()の高速化実験バージョン
        /// </summary>
        public static Image CreateContour2<T>(IChartScale scale, int width, int height, T?[,] values)
            where T : struct, IConvertible
        {
            if (null == scale)
                throw new ArgumentNullException("scale");

            if (width <= 0 || MaxPixelWidth < width)
                throw new ArgumentOutOfRangeException("width");

            if (height <= 0 || MaxPixelHeight < height)
                throw new ArgumentOutOfRangeException("height");

            if (null == values)
                throw new ArgumentNullException("values");

            int rowlength = values.GetLength(0);
            int columnlength = values.GetLength(1);

            // 最低(2,2)を要求する
            if (2 > rowlength || 2 > columnlength)
                throw new ArgumentNullException("values");

            Stopwatch sw = Stopwatch.StartNew();

            int blockwidth;
            int blockheight;
            int xstep = 1;
            int ystep = 1;
            int dx = rowlength;
            int dy = columnlength;
            // Halving goes on until each of the dx-1 cells gets at least one pixel. Example: 9
            // samples and width 4: 4/8 is 0, so dx becomes 4 and xstep 2; 4/3 gives blockwidth 1,
            // which draws 3 cells between samples 0, 2, 4 and 6.
            while (true)
            {
                blockwidth = width / (dx - 1);
                if (0 < blockwidth)
                    break;

                dx /= 2;
                xstep *= 2;
            }

            while (true)
            {
                blockheight = height / (dy - 1);
                if (0 < blockheight)
                    break;

                dy /= 2;
                ystep *= 2;
            }

            //補完差分を行う
            double dt = (1 < blockwidth) ? (double)1 / (blockwidth - 1) : 0d;
            // dt and ds run from 0 at a block's first pixel to exactly 1 at its last, so
            // neighboring blocks both show their shared sample at the pixels where they meet. A
            // one-pixel block uses only its top-left value. Example: blockwidth 5 gives dt 0.25,
            // so t takes 0, 0.25, 0.5, 0.75 and 1.
            double ds = (1 < blockheight) ? (double)1 / (blockheight - 1) : 0d;

            //データサイズ分の領域をあけておき、欠測分は背景色にしておく
            int blockImageWidth = (dx - 1) * blockwidth;
            // The intermediate image covers only the cells. It is stretched to the requested size
            // once it is filled.
            int blockImageHeight = (dy - 1) * blockheight;

            PixelFormat format = PixelFormat.Format32bppArgb; //フォーマットを32bit ARGBに指定
            int bytesPerPixel = 4;                            //ビットマップ1pxのByte数

            //画像作成
            Bitmap blockimage = new Bitmap(blockImageWidth, blockImageHeight, format);
            try
            {
                BitmapData bmpDat = blockimage.LockBits(new Rectangle(0, 0, blockImageWidth, blockImageHeight), ImageLockMode.WriteOnly, format);
                try
                {
                    byte[] fillbuf = new byte[bmpDat.Stride * blockImageHeight]; //バッファのサイズは Stride(左右マージン込みの1行分のサイズ)
                    Marshal.Copy(bmpDat.Scan0, fillbuf, 0, fillbuf.Length);      //ピクセル情報を配列にコピー(BGRA順)

                    // 各行
                    for (int row = 0; row < dy - 1; row++)
                    {
                        int r0 = row * ystep;
                        int r1 = (row + 1) * ystep;

                        // 各列
                        for (int column = 0; column < dx - 1; column++)
                        {
                            int c0 = column * xstep;
                            int c1 = (column + 1) * xstep;

                            // 矩形の四隅の値
                            T? value0 = values[c0, r0];
                            T? value1 = values[c0, r1];
                            T? value2 = values[c1, r0];
                            T? value3 = values[c1, r1];

                            // value1 is one row down and value2 one column to the right, which the
                            // weights below rely on. If any of the four corners is null, the whole
                            // cell is skipped.
                            if (null == value0 || null == value1 || null == value2 || null == value3)
                                //(矩形に欠測データを含む場合、色を塗らない)
                                continue;

                            double dv0 = value0.Value.ToDouble(null);
                            double dv1 = value1.Value.ToDouble(null);
                            double dv2 = value2.Value.ToDouble(null);
                            double dv3 = value3.Value.ToDouble(null);

                            //ブロック内
                            double interpolationValue;
                            for (int h = 0; h < blockheight; h++)
                            {
                                int y = row * blockheight + h;

                                double s = h * ds;

                                for (int w = 0; w < blockwidth; w++)
                                {
                                    int x = column * blockwidth + w;

                                    double t = w * dt;
                                    // These bilinear weights add up to 1: wr is for the top-left
                                    // corner, wg the lower-left, wb the upper-right and wa the
                                    // lower-right. Example: s = t = 0.5 gives each corner 0.25,
                                    // which is their average.
                                    double wr = (1 - s) * (1 - t);
                                    double wg = (1 - t) * s;
                                    double wb = t * (1 - s);
                                    double wa = t * s;

                                    interpolationValue = dv0 * wr + dv1 * wg + dv2 * wb + dv3 * wa;

                                    // カラースケールから色を抽出
                                    Color color = scale.GetColor(interpolationValue);

                                    // Each pixel gets its own scale color, so the number of
                                    // distinct colors depends on the scale rather than on a remap
                                    // table.
                                    int i = y * bmpDat.Stride + x * bytesPerPixel;
                                    fillbuf[i + 0] = color.B;    // B
                                    fillbuf[i + 1] = color.G;    // G
                                    fillbuf[i + 2] = color.R;    // R
                                    // Alpha is forced to 255, as in CreateBlock2, so every painted
                                    // pixel is opaque.
                                    fillbuf[i + 3] = 255;        // A(不透明)
                                }
                            }
                        }
                    }

                    Marshal.Copy(fillbuf, 0, bmpDat.Scan0, fillbuf.Length);  //配列のデータをビットマップに転送
                }
                finally
                {
                    blockimage.UnlockBits(bmpDat);
                }
            }
            catch (Exception)
            {
                blockimage.Dispose();
                throw;
            }

            // 目的のサイズに変換
            Bitmap bitmap = new Bitmap(width, height);
            Graphics gra = Graphics.FromImage(bitmap);
            try
            {
                gra.InterpolationMode = InterpolationMode.Low;
                // The filled cells are stretched to exactly width by height, and the intermediate
                // bitmap is released in the finally block.
                gra.DrawImage(blockimage, 0, 0, width, height);
            }
            catch (Exception)
            {
                bitmap.Dispose();
                throw;
            }
            finally
            {
                gra?.Dispose();
                blockimage?.Dispose();
            }

            Debug.WriteLine("contour chart create time = " + sw.ElapsedMilliseconds);

            return bitmap;
        }


        /// <summary>
        /// 指定された画像にグリッド線を描画します。
        /// </summary>
        /// <param name="image">出力対象の画像を指定。</param>
        /// <param name="color">グリッド線の色を指定。</param>
        /// <param name="xn">X軸方向の格子の分割数を指定。</param>
        /// <param name="yn">Y軸方向の格子の分割数を指定。</param>
        private static void DrawGrid(Image image, Color color, int xn, int yn)
        {
            if (null == image)
                throw new ArgumentNullException("image");

            // The lines are drawn straight onto the given image, which is changed in place.
            using (Graphics g = Graphics.FromImage(image))
            {
                using (Pen p = new Pen(color, 1.0f))
                {
                    p.DashStyle = DashStyle.Dot;

                    // y軸方向の格子を描く
                    int x0 = 0;
                    int x1 = image.Width - 1;

                    // Lines are spread evenly and include both edges, so yn divisions give yn+1
                    // lines. Example: height 101 and yn 4 give rows 0, 25, 50, 75 and 100.
                    for (int iy = 0; iy <= yn; iy++)
                    {
                        int y = (int)((double)(iy * (image.Height - 1)) / yn);

                        g.DrawLine(p, x0, y, x1, y);
                    }

                    // x軸方向の格子を描く
                    int y0 = 0;
                    int y1 = image.Height - 1;

                    for (int ix = 0; ix <= xn; ix++)
                    {
                        // Vertical lines follow the same rule across the width, with xn+1 lines
                        // for xn divisions.
                        int x = (int)((double)(ix * (image.Width - 1)) / xn);

                        g.DrawLine(p, x, y0, x, y1);
                    }
                }
            }
        }
    }
}
