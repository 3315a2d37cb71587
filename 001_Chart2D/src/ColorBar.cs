/*
 * A Windows Forms control that acts as a color scale. It spreads the anchor colors in ColorArray
 * into a table of ColorCount interpolated colors, paints that table as a vertical bar and maps
 * data values onto it through GetColor. Setting ColorArray, or changing ColorCount to a new
 * length, rebuilds the table through CreateCorrectionColors and repaints the control. Minimum and
 * Maximum only set the value range, and the maximum maps to the first color, which is drawn at the
 * top.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace Chart2D
{
    public class ColorBar : Control, IChartScale
    {
        private const ushort DefaultColorCount = 7;
        private const int DefaultMinimum = 0;
        private const int DefaultMaximum = 100;

        private ushort _colorCount = DefaultColorCount;
        private double _minimum = DefaultMinimum;
        private double _maximum = DefaultMaximum;
        private double _span = DefaultMaximum - DefaultMinimum;
        private double _reciprocalSpan = 1d / (DefaultMaximum - DefaultMinimum);
        /// <summary>
        /// The default anchors run red, yellow, cyan, blue, and are spread over the default 7
        /// colors.
        /// </summary>
        private Color[] _colorArray = new Color[] { Color.FromArgb(255, 0, 0), Color.FromArgb(255, 255, 0), Color.FromArgb(0, 255, 255), Color.FromArgb(0, 0, 255) };
        private Color[] _correctedColorArray = new Color[0];

        /// <summary>
        /// 線形補間で色を割り当てるための色スケールを取得または設定します。
        /// </summary>
        public Color[] ColorArray
        {
            get { return _colorArray; }
            set
            {
                _colorArray = value;
                // Every assignment rebuilds the table, even if the same array is assigned again.
                CreateCorrectionColors();
                Invalidate();
            }
        }

        /// <summary>
        /// 線形補間済みの色の数を取得または設定します。
        /// </summary>
        public ushort ColorCount
        {
            get { return _colorCount; }
            set
            {
                if (value < 2 || 256 < value)
                    throw new ArgumentOutOfRangeException();

                _colorCount = value;

                //リサイズまたは生成
                if (null == _correctedColorArray || false == (_correctedColorArray.Length == value))
                {
                    CreateCorrectionColors();
                }

                Invalidate();
            }
        }


        /// <summary>
        /// 取得するデータの最小値(RGB色割当の下限値)を取得または設定します。
        /// </summary>
        public double Minimum
        {
            get { return _minimum; }
            set
            {
                _minimum = value;
                _span = _maximum - _minimum;
                // The span and its reciprocal are cached here so that GetColor can multiply
                // instead of divide. Neither setter rebuilds the colors or repaints the control.
                _reciprocalSpan = 1d / _span;
            }
        }


        /// <summary>
        /// 取得するデータの最大値(RGB色割当の上限値)を取得または設定します。
        /// </summary>
        public double Maximum
        {
            get { return _maximum; }
            set
            {
                _maximum = value;
                _span = _maximum - _minimum;
                _reciprocalSpan = 1d / _span;
            }
        }


        /// <summary>
        /// 取得するデータの範囲を取得します。
        /// </summary>
        public double Span { get { return _span; } }


        /// <summary>
        /// カラースケールアルファ
        /// </summary>
        public Byte Alpha { get; set; } = 255;

        /// <summary>
        /// インスタンスを初期化
        /// </summary>
        public ColorBar()
        {
            // Alpha is read only while the table is built, and only for interpolated entries, so
            // anchor copies keep their own alpha.
            CreateCorrectionColors();
        }


        /// <summary>
        /// サイズ変更に伴うコントロール更新
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            Invalidate();
        }


        /// <summary>
        /// カラーバー描画
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            // nullまたは色数＜2はカラー描画なし
            if (0 != Width && 0 != Height
                && null != ColorArray && 2 <= ColorArray.Length
                && 2 <= ColorCount)
            {
                // When there are fewer pixel rows than colors, the bar shows a smooth gradient of
                // the anchors instead of blocks thinner than a pixel.
                if (Height < ColorCount)
                    PaintLiner(e.Graphics);
                else
                    PaintBlock(e.Graphics);

                // デザインモード時のみ枠を描画
                if (DesignMode)
                    ControlPaint.DrawBorder(e.Graphics, ClientRectangle, SystemColors.ActiveBorder, ButtonBorderStyle.Dashed);
            }

            // コントロールの背景描画等
            base.OnPaint(e);
        }


        /// <summary>
        /// グラデーション描画(ColorArrayプロパティの色覧表示に使用)
        /// </summary>
        protected virtual void PaintLiner(Graphics g)
        {
            LinearGradientBrush lgBrush = new LinearGradientBrush(ClientRectangle, default(Color), default(Color), LinearGradientMode.Vertical);

            ColorBlend cBlend = new ColorBlend();
            cBlend.Colors = ColorArray;
            cBlend.Positions = new float[ColorArray.Length];
            for (int i = 0; i < cBlend.Positions.Length; i++)
                cBlend.Positions[i] = (float)i / (cBlend.Positions.Length - 1);

            lgBrush.InterpolationColors = cBlend;
            g.FillRectangle(lgBrush, ClientRectangle);
            lgBrush.Dispose();
        }


        /// <summary>
        /// ブロックパターン線形補完済み(ColorCountプロパティの色覧表示に使用)
        /// </summary>
        protected virtual void PaintBlock(Graphics g)
        {
            // Block heights are floats so the blocks fill Height exactly. Block 0, the color for
            // Maximum, is at the top, matching GetColor.
            float blockHeight = (float)Height / ColorCount;

            for (int i = 0; i < ColorCount; i++)
            {
                Color color = _correctedColorArray[i];

                using (SolidBrush brush = new SolidBrush(color))
                {
                    g.FillRectangle(brush, 0, blockHeight * i, Width, blockHeight);
                }
            }
        }


        /// <summary>
        /// 指定された値に対応する色を取得します。
        /// </summary>
        /// <param name="value">色に変換するデータを指定。</param>
        public Color GetColor(double value)
        {
            Color[] colors = _correctedColorArray;
            int colorLength = colors != null ? colors.Length : 0;
            if (0 >= colorLength)
            {
                return Color.Empty;
            }

            // t is 0 at Maximum and 1 at Minimum, and the index is truncated and then clamped to
            // the table. Example: range 0..100 with 7 colors: value 100 gives index 0, value 50
            // gives 3, value 0 gives 6, and 120 gives a negative index, which is clamped to 0.
            double t = (_maximum - value) * _reciprocalSpan;
            int index = (int)(t * (colorLength - 1));
            if (index < 0)
            {
                index = 0;
            }
            else if (index >= colorLength)
            {
                index = colorLength - 1;
            }
            return colors[index];
        }


        /// <summary>
        /// ブロックパターンの補色配列作成
        /// </summary>
        private void CreateCorrectionColors()
        {
            if (0 >= (_colorArray?.Length ?? 0))
                return;

            // カラー配列のリサイズ
            if (null == _correctedColorArray)
            {
                _correctedColorArray = new Color[_colorCount];
            }
            else
            {
                Array.Resize(ref _correctedColorArray, _colorCount);
            }

            // カラースケール間に存在する補色を(_colorArrayの線形補完)作成
            //・_colorArrayに赤、青の2色が格納されていた場合、色数を3とすれば中間色として紫が割り当てられる
            //・従来の紫1色の割り当てが補間により紫の濃淡で割り当て可能となる
            double threshold = 1d / (_colorCount - 1);
            int colorMax = _colorArray.Length - 1;

            for (int i = 0; i < _colorCount; i++)
            {
                // value is the position of entry i along the anchors. Example: 4 anchors and 7
                // colors give value = 3 × i / 6, so i = 1 gives 0.5.
                double value = (colorMax * i) * threshold;

                // The integer part is taken with 1/1024 resolution. A whole value copies that
                // anchor, and a fractional one blends it with the next anchor. Example: 0.5
                // between red (255,0,0) and yellow (255,255,0) gives (255,127,0).
                int i0 = ((int)(value * 1024)) >> 10;
                if (0 == value - i0)
                {
                    // 整数値
                    _correctedColorArray[i] = _colorArray[i0];
                }
                else
                {
                    // 値0の色と値1の色の間に線形補間で補色を追加する
                    int i1 = i0 + 1;
                    double t = value - i0;

                    Color from = _colorArray[i0];
                    Color to = _colorArray[i1];
                    _correctedColorArray[i] = Color.FromArgb(
                            Alpha,
                            (int)(from.R + (to.R - from.R) * t),
                            (int)(from.G + (to.G - from.G) * t),
                            (int)(from.B + (to.B - from.B) * t));
                }
            }
        }
    }
}
