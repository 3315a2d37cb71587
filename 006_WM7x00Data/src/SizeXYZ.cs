using System;
using System.Drawing;

namespace WM7x00Data
{
    [Serializable]
    public class SizeXYZ : SizeXY
    {
        #region メンバ変数
        /// <summary> 始点のZ座標 </summary>
        protected int _z0;
        /// <summary> 終点のZ座標 </summary>
        protected int _z1;
        /// <summary> 高さ </summary>
        protected int _height;
        #endregion

        #region プロパティ

        /// <summary> Z座標の始点 </summary>
        public int Z0
        {
            get { return _z0; }
            set
            {
                _z0 = value;
                _height = _z1 - _z0;
            }
        }

        /// <summary> Z座標の終点 </summary>
        public int Z1
        {
            get { return _z1; }
            set
            {
                _z1 = value;
                _height = _z1 - _z0;
            }
        }

        /// <summary> 高さ </summary>
        public int Height
        {
            get { return _height; }
            set
            {
                _height = value;
                _z1 = _z0 + _height;
            }
        }

        /// <summary> XZ位置 </summary>
        public Point XZLocation { get { return new Point(_x0, _z0); } }

        /// <summary> YZ位置 </summary>
        public Point YZLocation { get { return new Point(_y0, _z0); } }

        /// <summary> XZサイズ </summary>
        public Size XZSize { get { return new Size(_width, _height); } }

        /// <summary> YZサイズ </summary>
        public Size YZSize { get { return new Size(_depth, _height); } }

        /// <summary> XZ矩形 </summary>
        public Rectangle XZRectangle { get { return new Rectangle(_x0, _z0, _width, _height); } }

        /// <summary> YZ矩形 </summary>
        public Rectangle YZRectangle { get { return new Rectangle(_y0, _z0, _depth, _height); } }
        #endregion

        #region コンストラクタ
        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public SizeXYZ() { }
        #endregion

        #region メソッド
        /// <summary>
        /// メンバを初期化する
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();
            _z0 = _z1 = _height = 0;
        }

        /// <summary>
        /// 始点と終点のXYZ座標を入力
        /// </summary>
        /// <param name="x0">始点のX</param>
        /// <param name="y0">始点のY</param>
        /// <param name="z0">始点のZ</param>
        /// <param name="x1">終点のX</param>
        /// <param name="y1">終点のY</param>
        /// <param name="z1">終点のZ</param>
        /// <returns> 正常終了・異常終了 </returns>
        public virtual bool SetX0Y0Z0X1Y1Z1(int x0, int y0, int z0, int x1, int y1, int z1)
        {
            if (z0 == z1 || !SetX0Y0X1Y1(x0, y0, x1, y1)) return false;
            _z0 = Math.Min(z0, z1);
            _z1 = Math.Max(z0, z1);
            _height = Math.Abs(z1 - z0);
            return true;
        }

        /// <summary>
        /// 始点のXYZと、幅・奥行き・高さを入力
        /// </summary>
        /// <param name="x"> 始点のX </param>
        /// <param name="y"> 始点のY </param>
        /// <param name="z"> 始点のZ </param>
        /// <param name="width"> 幅 </param>
        /// <param name="depth"> 奥行き </param>
        /// <param name="height"> 高さ </param>
        /// <returns> 正常終了・異常終了 </returns>
        public virtual bool SetXYZWDH(int x, int y, int z, int width, int depth, int height)
        {
            return SetX0Y0Z0X1Y1Z1(x, y, z, x + width, y + depth, z + height);
        }

        /// <summary>
        /// 点がXZ矩形内にあるかを判定する
        /// </summary>
        public Position ContainsXZ(int x, int z, int tolerance = 0)
        {
            // 矩形の縦横それぞれについて判定
            // 最大値　＜　最小値　＝　矩形外
            // 最小値　≦　src　≦　最大値　＝　矩形内
            // 最小値　－　許容差　≦　src　≦　最小値　＋　許容差　＝　最小値に接している
            // 最大値　－　許容差　≦　src　≦　最大値　＋　許容差　＝　最大値に接している
            // 例　矩形横方向が10～90、許容差が5、点が8の場合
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
            int rangeZ = RangeFlagBy2Bit(z, _z0, _z1, tolerance);
            int flag;

            if ((rangeX * rangeZ) == 0)
            {
                flag = 0;
            }
            else
            {
                flag = (3 * (rangeZ - 1) + rangeX);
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
        /// 点がYZ矩形内にあるかを判定する
        /// </summary>
        public Position ContainsYZ(int y, int z, int tolerance = 0)
        {
            // 矩形の縦横それぞれについて判定
            // 最大値　＜　最小値　＝　矩形外
            // 最小値　≦　src　≦　最大値　＝　矩形内
            // 最小値　－　許容差　≦　src　≦　最小値　＋　許容差　＝　最小値に接している
            // 最大値　－　許容差　≦　src　≦　最大値　＋　許容差　＝　最大値に接している
            // 例　矩形横方向が10～90、許容差が5、点が8の場合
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

            int rangeY = RangeFlagBy2Bit(y, _y0, _y1, tolerance);
            int rangeZ = RangeFlagBy2Bit(z, _z0, _z1, tolerance);
            int flag;

            if ((rangeY * rangeZ) == 0)
            {
                flag = 0;
            }
            else
            {
                flag = (3 * (rangeZ - 1) + rangeY);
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
        #endregion
    }
}
