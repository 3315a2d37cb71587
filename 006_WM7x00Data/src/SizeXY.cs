using System;
using System.Drawing;

namespace WM7x00Data
{
    /// <summary>
    /// XYのサイズを扱う
    /// </summary>
    [Serializable]
    public class SizeXY
    {
        #region メンバ変数
        /// <summary> 始点のX座標 </summary>
        protected int _x0;
        /// <summary> 始点のY座標 </summary>
        protected int _y0;
        /// <summary> 終点のX座標 </summary>
        protected int _x1;
        /// <summary> 終点のY座標 </summary>
        protected int _y1;
        /// <summary> 幅 </summary>
        protected int _width;
        /// <summary> 奥行き </summary>
        protected int _depth;
        #endregion

        #region プロパティ

        /// <summary> Ｘ座標の始点 </summary>
        public int X0
        {
            get { return _x0; }
            set
            {
                _x0 = value;
                _width = _x1 - _x0;
            }
        }
        /// <summary> Ｙ座標の始点 </summary>
        public int Y0
        {
            get { return _y0; }
            set
            {
                _y0 = value;
                _depth = _y1 - _y0;
            }
        }

        /// <summary> Ｘ座標の終点 </summary>
        public int X1
        {
            get { return _x1; }
            set
            {
                _x1 = value;
                _width = _x1 - _x0;
            }
        }

        /// <summary> Ｙ座標の終点 </summary>
        public int Y1
        {
            get { return _y1; }
            set
            {
                _y1 = value;
                _depth = _y1 - _y0;
            }
        }

        /// <summary> 幅 </summary>
        public int Width
        {
            get { return _width; }
            set
            {
                _width = value;
                _x1 = _x0 + _width;
            }
        }

        /// <summary> 奥行き </summary>
        public int Depth
        {
            get { return _depth; }
            set
            {
                _depth = value;
                _y1 = _y0 + _depth;
            }
        }

        /// <summary> XYの座標 </summary>
        public Point XYLocation { get { return new Point(_x0, _y0); } }

        /// <summary> XYのサイズ </summary>
        public Size XYSize { get { return new Size(_width, _depth); } }

        /// <summary> XYの矩形 </summary>
        public Rectangle XYRectangle { get { return new Rectangle(_x0, _y0, _width, _depth); } }
        #endregion

        #region コンストラクタ
        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public SizeXY() { }
        #endregion

        #region メソッド
        /// <summary>
        /// メンバを初期化する
        /// </summary>
        public virtual void Initialize()
        {
            _x0 = _y0 = _x1 = _y1 = _width = _depth = 0;
        }

        /// <summary>
        /// 始点と終点のXY座標を入力
        /// </summary>
        /// <param name="x0">始点のX</param>
        /// <param name="y0">始点のY</param>
        /// <param name="x1">終点のX</param>
        /// <param name="y1">終点のY</param>
        /// <returns> 正常終了・異常終了 </returns>
        public virtual bool SetX0Y0X1Y1(int x0, int y0, int x1, int y1)
        {
            if (x0 == x1 || y0 == y1) return false;
            _x0 = Math.Min(x0, x1);
            _y0 = Math.Min(y0, y1);
            _x1 = Math.Max(x0, x1);
            _y1 = Math.Max(y0, y1);
            _width = Math.Abs(x1 - x0);
            _depth = Math.Abs(y1 - y0);
            return true;
        }

        /// <summary>
        /// 始点のXYと、幅・奥行きを入力
        /// </summary>
        /// <param name="x">始点のX</param>
        /// <param name="y">始点のY</param>
        /// <param name="width">幅</param>
        /// <param name="depth">奥行き</param>
        /// <returns> 正常終了・異常終了 </returns>
        public virtual bool SetXYWD(int x, int y, int width, int depth)
        {
            return SetX0Y0X1Y1(x, y, x + width, y + depth);
        }

        /// <summary>
        /// 点がXY矩形内にあるかを判定する
        /// </summary>
        public Position ContainsXY(int x, int y, int tolerance = 0)
        {
            // 矩形の縦横それぞれについて判定
            // 最大値　＜　最小値　＝　矩形外
            // 最小値　≦　src　≦　最大値　＝　矩形内
            // 最小値　－　許容差　≦　src　≦　最小値　＋　許容差　＝　最小値に接している
            // 最大値　－　許容差　≦　src　≦　最大値　＋　許容差　＝　最大値に接している
            // 例　矩形横方向が10～90、許容差5、点8
            //
            //     最小値　－　許容差
            //         ｜　最小値
            //         ｜　　 最小値　＋　許容差
            //         ｜　　　　I　8
            // ｜－－－－－－－－－－－－－－－－－－－－－－－－｜
            //            5　　10　 15　　　　　　　　　　 85　 90　　95
            //                  ｜　　　　                 ｜　　最大値　＋　許容差
            //                  ｜　　　最大値　－　許容差
            //                  　最大値

            int rangeX = RangeFlagBy2Bit(x, _x0, _x1, tolerance);
            int rangeY = RangeFlagBy2Bit(y, _y0, _y1, tolerance);
            int flag;

            if ((rangeX * rangeY) == 0)
            {
                flag = 0;
            }
            else
            {
                flag = (3 * (rangeY - 1) + rangeX);
            }

            try
            {
                return (Position)flag;
            }
            catch (Exception)
            {
                return Position.OutsideArea;
            }
        }

        /// <summary>
        /// ２ビットの判定
        /// </summary>
        /// <returns>
        /// 0 : 超過
        /// 1 : 最小値から許容差内・接している
        /// 2 : 最大値から許容差内・接している
        /// 3 : 範囲内
        /// </returns>
        protected int RangeFlagBy2Bit(int src, int min, int max, int tol)
        {
            int ret = 0;
            if ((min - tol) <= src && src <= (min + tol))
            {
                ret = 1;
            }
            else if ((max - tol) <= src && src <= (max + tol))
            {
                ret = 2;
            }
            else if (min <= src && src <= max)
            {
                ret = 3;
            }
            return ret;
        }

        /// <summary>
        /// 一次元目の重なりの検出
        /// </summary>
        protected bool IsOverlap1D(int src0, int src1, int trg0, int trg1, int tol)
        {
            var src0small = Math.Min(src0, src1);
            var src1big = Math.Max(src0, src1);

            var trg0small = Math.Min(trg0, trg1) - tol;
            var trg1big = Math.Max(trg0, trg1) + tol;

            var isBeforeBig = src0small < trg1big;
            var isAfterSmall = trg0small < src1big;
            return isBeforeBig && isAfterSmall;
        }

        /// <summary>
        /// 二次元目の重なりの検出
        /// </summary>
        protected bool IsOverlap2D(int srcX0, int srcY0, int srcX1, int srcY1, int trgX0, int trgY0, int trgX1, int trgY1, int tol)
        {
            return IsOverlap1D(srcX0, srcX1, trgX0, trgX1, tol) && IsOverlap1D(srcY0, srcY1, trgY0, trgY1, tol);
        }

        /// <summary>
        /// 本オブジェクトと他オブジェクトのXY矩形が重なるかを判定する
        /// </summary>
        public bool IsOverlapXY(int x0, int y0, int x1, int y1, int tolerance)
        {
            return IsOverlap2D(x0, y0, x1, y1, X0, Y0, X1, Y1, tolerance);
        }
        #endregion
    }
}
