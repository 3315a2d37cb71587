/*
 * Keeps an XY rectangle, plus Z inherited from SizeXYZ, inside a mapping region given by minimum
 * and maximum X and Y. The region spans the whole int range until the constructor or SetRegion
 * narrows it. The setters order and clamp incoming coordinates to that region. Edit applies a drag
 * of dx, dy to whichever part was grabbed: the interior, one edge or one corner. When an edge or
 * corner is dragged onto or past the opposite side, the rectangle is flipped and ps is rewritten
 * to the part now being held, so the caller's next Edit with that ps keeps dragging the same
 * physical side.
 */
using System;
namespace WM7x00Data
{
    /// <summary>
    /// エリア構造体
    /// </summary>
    [Serializable]
    public class AreaInfo : SizeXYZ
    {
        #region メンバ変数

        /// <summary> マッピング領域のXの最小値 </summary>
        protected int _minX = int.MinValue;
        /// <summary> マッピング領域のYの最小値 </summary>
        protected int _minY = int.MinValue;
        /// <summary> マッピング領域のXの最大値 </summary>
        protected int _maxX = int.MaxValue;
        /// <summary> マッピング領域のYの最大値 </summary>
        protected int _maxY = int.MaxValue;
        #endregion

        #region 状態

        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public AreaInfo() { }

        /// <summary>
        /// マッピング可能なXYの最大値・最小値を設定するコンストラクタ
        /// </summary>
        /// <param name="minX"> マッピング領域のXの最小値 </param>
        /// <param name="minY"> マッピング領域のYの最小値 </param>
        /// <param name="maxX"> マッピング領域のXの最大値 </param>
        /// <param name="maxY"> マッピング領域のYの最大値 </param>
        public AreaInfo(int minX, int minY, int maxX, int maxY) : this()
        {
            // The region is stored before any coordinates are set, so later setters clamp against
            // it.
            SetRegion(minX, minY, maxX, maxY);
        }

        /// <summary>
        /// 領域を設定する
        /// </summary>
        /// <param name="minX"> マッピング領域のXの最小値 </param>
        /// <param name="minY"> マッピング領域のYの最小値 </param>
        /// <param name="maxX"> マッピング領域のXの最大値 </param>
        /// <param name="maxY"> マッピング領域のYの最大値 </param>
        public void SetRegion(int minX, int minY, int maxX, int maxY)
        {
            // Swapped bounds are reordered. SetRegion(100, 0, 10, 50) stores X 10..100 and Y
            // 0..50.
            _minX = Math.Min(minX, maxX);
            _minY = Math.Min(minY, maxY);
            _maxX = Math.Max(minX, maxX);
            _maxY = Math.Max(minY, maxY);
        }

        /// <summary>
        /// 左上の座標と、右下の座標を指定する
        /// </summary>
        /// <param name="x0"> 左上のX座標 </param>
        /// <param name="y0"> 左上のY座標 </param>
        /// <param name="x1"> 右下のX座標 </param>
        /// <param name="y1"> 右下のY座標 </param>
        /// <returns> 正常終了・異常終了 </returns>
        public override bool SetX0Y0X1Y1(int x0, int y0, int x1, int y1)
        {
            // Corners are ordered first, then clamped into the region, and then the base checks
            // them and stores them. With region X 0..100 and x0=120, x1=-20, the left side becomes
            // Max(-20, 0)=0 and the right side becomes Min(120, 100)=100.
            return base.SetX0Y0X1Y1(
                Math.Max(Math.Min(x0, x1), _minX),
                Math.Max(Math.Min(y0, y1), _minY),
                Math.Min(Math.Max(x0, x1), _maxX),
                Math.Min(Math.Max(y0, y1), _maxY));
        }

        /// <summary>
        /// 左上の座標と、幅・奥行きを指定する
        /// </summary>
        /// <param name="x"> 左上のX座標 </param>
        /// <param name="y"> 左上のY座標 </param>
        /// <param name="width"> 幅 </param>
        /// <param name="depth"> 奥行き </param>
        /// <returns> 正常終了・異常終了 </returns>
        public override bool SetXYWD(int x, int y, int width, int depth)
        {
            // Sizes of zero or less are rejected and leave the rectangle unchanged.
            if (width <= 0 || depth <= 0) return false;
            // The start point is raised to the region minimum. The size is then trimmed against
            // the maximum below.
            _x0 = (x < _minX) ? _minX : x;
            _y0 = (y < _minY) ? _minY : y;
            // The width is trimmed so the right edge stops at the region maximum. With x0=90,
            // width 20 and max X 100, the width becomes 10.
            _width = (_x0 + width > _maxX) ? _maxX - _x0 : width;
            _depth = (_y0 + depth > _maxY) ? _maxY - _y0 : depth;
            // The end points are derived from the clamped start and the trimmed size, so all six
            // fields stay consistent.
            _x1 = _x0 + _width;
            _y1 = _y0 + _depth;
            return true;
        }

        /// <summary>
        /// 座標を編集
        /// </summary>
        public bool Edit(Position FixObject, int dx, int dy, ref Position ps)
        {
            // FixObject names the grabbed part. Only the edge and corner moves can change ps, and
            // only when they flip the rectangle. Any other Position value returns false and
            // changes nothing.
            switch (FixObject)
            {
                // A whole-area move never changes ps and keeps the width and depth.
                case Position.InSideArea: MoveArea(dx, dy); break;
                case Position.OnLineTop: MoveLineTop(dx, dy, ref ps); break;
                case Position.OnLineBottom: MoveLineBottom(dx, dy, ref ps); break;
                case Position.OnLineLeft: MoveLineLeft(dx, dy, ref ps); break;
                case Position.OnLineRight: MoveLineRight(dx, dy, ref ps); break;
                case Position.OnPointTopLeft: MovePointTopLeft(dx, dy, ref ps); break;
                case Position.OnPointTopRight: MovePointTopRight(dx, dy, ref ps); break;
                case Position.OnPointBottomLeft: MovePointBottomLeft(dx, dy, ref ps); break;
                case Position.OnPointBottomRight: MovePointBottomRight(dx, dy, ref ps); break;
                default: return false;
            }
            return true;
        }

        /// <summary>
        /// 領域を移動する
        /// </summary>
        private bool MoveArea(int dx, int dy)
        {
            // Each flag drops to false when a clamp has already pinned that axis to a region
            // limit, so the delta is not added on top. With min X 0, x0=5, width 20 and dx=-10,
            // the result is x0=0 and x1=20, and no shift follows.
            bool endX = true;
            bool endY = true;

            if (_x0 + dx < _minX)
            {
                _x0 = _minX;
                _x1 = _minX + _width;
                endX = false;
            }
            if (_x1 + dx > _maxX)
            {
                _x1 = _maxX;
                _x0 = _maxX - _width;
                endX = false;
            }
            if (_y0 + dy < _minY)
            {
                _y0 = _minY;
                _y1 = _minY + _depth;
                endY = false;
            }
            if (_y1 + dy > _maxY)
            {
                _y1 = _maxY;
                _y0 = _maxY - _depth;
                endY = false;
            }

            // Only an axis that hit no limit is shifted by the full delta.
            if (endX)
            {
                _x0 += dx;
                _x1 += dx;
            }
            if (endY)
            {
                _y0 += dy;
                _y1 += dy;
            }
            // This always returns true. Edit does not read the value.
            return true;
        }

        /// <summary>
        /// 枠線の上線を移動する
        /// </summary>
        private void MoveLineTop(int dx, int dy, ref Position ps)
        {
            // A top edge dragged below the region minimum stops at the minimum.
            if (_y0 + dy < _minY)
            {
                _y0 = _minY;
                // The depth is recomputed from the edges after every change so it matches Y0 and
                // Y1.
                _depth = Math.Abs(_y1 - _y0);
            }
            else if (_y0 + dy >= _y1)
            {
                // The top edge is dragged onto or past the bottom edge. The old bottom becomes the
                // top, and the dragged position, capped at max Y, becomes the bottom. With y0=10,
                // y1=50 and dy=60, the result is y0=50, y1=70 and depth 20, and the grab moves to
                // the bottom edge.
                var tmp = _y0 + dy;
                _y0 = _y1;
                _y1 = Math.Min(tmp, _maxY);
                _depth = Math.Abs(_y1 - _y0);

                ps = Position.OnLineBottom;
            }
            else
            {
                _y0 += dy;
                _depth = Math.Abs(_y1 - _y0);
            }
        }

        /// <summary>
        /// 枠線の下線を移動する
        /// </summary>
        private void MoveLineBottom(int dx, int dy, ref Position ps)
        {
            // This mirrors the top edge: the bottom edge is capped at the region maximum.
            if (_y1 + dy > _maxY)
            {
                _y1 = _maxY;
                _depth = Math.Abs(_y1 - _y0);
            }
            else if (_y1 + dy <= _y0)
            {
                // A bottom edge dragged onto or above the top edge turns the old top into the
                // bottom. The new top is floored at min Y, and the grab moves to the top edge.
                var tmp = _y1 + dy;
                _y1 = _y0;
                _y0 = Math.Max(tmp, _minY);
                _depth = Math.Abs(_y1 - _y0);

                ps = Position.OnLineTop;
            }
            else
            {
                _y1 += dy;
                _depth = Math.Abs(_y1 - _y0);
            }
        }

        /// <summary>
        /// 枠線の左線を移動する
        /// </summary>
        private void MoveLineLeft(int dx, int dy, ref Position ps)
        {
            // This is the X-axis version of the top-edge move: the left edge is clamped at min X.
            if (_x0 + dx < _minX)
            {
                _x0 = _minX;
                _width = Math.Abs(_x1 - _x0);
            }
            else if (_x0 + dx >= _x1)
            {
                // A left edge dragged onto or past the right edge makes the old right edge the new
                // left. The new right edge is capped at max X, and the grab moves to the right
                // edge.
                var tmp = _x0 + dx;
                _x0 = _x1;
                _x1 = Math.Min(tmp, _maxX);
                _width = Math.Abs(_x1 - _x0);

                ps = Position.OnLineRight;
            }
            else
            {
                _x0 += dx;
                _width = Math.Abs(_x1 - _x0);
            }
        }

        /// <summary>
        /// 枠線の右線を移動する
        /// </summary>
        private void MoveLineRight(int dx, int dy, ref Position ps)
        {
            // The right edge is capped at the region maximum.
            if (_x1 + dx > _maxX)
            {
                _x1 = _maxX;
                _width = Math.Abs(_x1 - _x0);
            }
            else if (_x1 + dx <= _x0)
            {
                // A right edge dragged onto or past the left edge makes the old left edge the new
                // right. The new left edge is floored at min X, and the grab moves to the left
                // edge.
                var tmp = _x1 + dx;
                _x1 = _x0;
                _x0 = Math.Max(tmp, _minX);
                _width = Math.Abs(_x1 - _x0);

                ps = Position.OnLineLeft;
            }
            else
            {
                _x1 += dx;
                _width = Math.Abs(_x1 - _x0);
            }
        }

        /// <summary>
        /// 枠線の左上点を移動する
        /// </summary>
        private void MovePointTopLeft(int dx, int dy, ref Position ps)
        {
            // There are four cases: both axes cross the opposite sides, only X crosses, only Y
            // crosses, or neither crosses. A crossed axis is flipped with its new far side capped
            // at the region maximum.
            if (_x0 + dx >= _x1 && _y0 + dy >= _y1)
            {
                var tmpX = _x0 + dx;
                _x0 = _x1;
                _x1 = Math.Min(tmpX, _maxX);
                var tmpY = _y0 + dy;
                _y0 = _y1;
                _y1 = Math.Min(tmpY, _maxY);

                ps = Position.OnPointBottomRight;
            }
            else if (_x0 + dx >= _x1 && _y0 + dy < _y1)
            {
                // Only X crosses, so the Y delta is not applied in this step. With x0=10, x1=50,
                // y0=10, dx=60 and dy=-5, the result is x0=50, x1=70, y0 still 10, and the grab
                // moves to the top-right corner.
                var tmpX = _x0 + dx;
                _x0 = _x1;
                _x1 = Math.Min(tmpX, _maxX);

                ps = Position.OnPointTopRight;
            }
            else if (_x0 + dx < _x1 && _y0 + dy >= _y1)
            {
                // Only Y crosses, so the X delta is not applied in this step.
                var tmpY = _y0 + dy;
                _y0 = _y1;
                _y1 = Math.Min(tmpY, _maxY);

                ps = Position.OnPointBottomLeft;
            }
            else
            {
                // With no crossing, both deltas are applied. Each moved side is floored at the
                // region minimum.
                if (_x0 + dx < _minX)
                {
                    _x0 = _minX;
                }
                else
                {
                    _x0 += dx;
                }

                if (_y0 + dy < _minY)
                {
                    _y0 = _minY;
                }
                else
                {
                    _y0 += dy;
                }
            }

            // The width and depth are recomputed once, after whichever case ran.
            _width = Math.Abs(_x1 - _x0);
            _depth = Math.Abs(_y1 - _y0);
        }

        /// <summary>
        /// 枠線の右上点を移動する
        /// </summary>
        private void MovePointTopRight(int dx, int dy, ref Position ps)
        {
            // This mirrors the top-left corner, with the right side moving instead. A crossed X is
            // floored at min X, and a crossed Y is capped at max Y.
            if (_x1 + dx <= _x0 && _y0 + dy >= _y1)
            {
                var tmpX = _x1 + dx;
                _x1 = _x0;
                _x0 = Math.Max(tmpX, _minX);
                var tmpY = _y0 + dy;
                _y0 = _y1;
                _y1 = Math.Min(tmpY, _maxY);

                ps = Position.OnPointBottomLeft;
            }
            else if (_x1 + dx <= _x0 && _y0 + dy < _y1)
            {
                var tmpX = _x1 + dx;
                _x1 = _x0;
                _x0 = Math.Max(tmpX, _minX);

                ps = Position.OnPointTopLeft;
            }
            else if (_x1 + dx > _x0 && _y0 + dy >= _y1)
            {
                var tmpY = _y0 + dy;
                _y0 = _y1;
                _y1 = Math.Min(tmpY, _maxY);

                ps = Position.OnPointBottomRight;
            }
            else
            {
                // The right side is capped at max X and the top is floored at min Y.
                if (_x1 + dx > _maxX)
                {
                    _x1 = _maxX;
                }
                else
                {
                    _x1 += dx;
                }

                if (_y0 + dy < _minY)
                {
                    _y0 = _minY;
                }
                else
                {
                    _y0 += dy;
                }
            }

            _width = Math.Abs(_x1 - _x0);
            _depth = Math.Abs(_y1 - _y0);
        }

        /// <summary>
        /// 枠線の左下点を移動する
        /// </summary>
        private void MovePointBottomLeft(int dx, int dy, ref Position ps)
        {
            // The bottom-left corner uses the same four cases. A crossed X is capped at max X, and
            // a crossed Y is floored at min Y.
            if (_x0 + dx >= _x1 && _y1 + dy <= _y0)
            {
                var tmpX = _x0 + dx;
                _x0 = _x1;
                _x1 = Math.Min(tmpX, _maxX);
                var tmpY = _y1 + dy;
                _y1 = _y0;
                _y0 = Math.Max(tmpY, _minY);

                ps = Position.OnPointTopRight;
            }
            else if (_x0 + dx >= _x1 && _y1 + dy > _y0)
            {
                var tmpX = _x0 + dx;
                _x0 = _x1;
                _x1 = Math.Min(tmpX, _maxX);

                ps = Position.OnPointBottomRight;
            }
            else if (_x0 + dx < _x1 && _y1 + dy <= _y0)
            {
                var tmpY = _y1 + dy;
                _y1 = _y0;
                _y0 = Math.Max(tmpY, _minY);

                ps = Position.OnPointTopLeft;
            }
            else
            {
                // The left side is floored at min X and the bottom is capped at max Y.
                if (_x0 + dx < _minX)
                {
                    _x0 = _minX;
                }
                else
                {
                    _x0 += dx;
                }

                if (_y1 + dy > _maxY)
                {
                    _y1 = _maxY;
                }
                else
                {
                    _y1 += dy;
                }
            }

            _width = Math.Abs(_x1 - _x0);
            _depth = Math.Abs(_y1 - _y0);
        }

        /// <summary>
        /// 枠線の右下点を移動する
        /// </summary>
        private void MovePointBottomRight(int dx, int dy, ref Position ps)
        {
            // The bottom-right corner uses the same four cases. Both crossed axes are floored at
            // the region minimums.
            if (_x1 + dx <= _x0 && _y1 + dy <= _y0)
            {
                var tmpX = _x1 + dx;
                _x1 = _x0;
                _x0 = Math.Max(tmpX, _minX);
                var tmpY = _y1 + dy;
                _y1 = _y0;
                _y0 = Math.Max(tmpY, _minY);

                ps = Position.OnPointTopLeft;
            }
            else if (_x1 + dx <= _x0 && _y1 + dy > _y0)
            {
                var tmpX = _x1 + dx;
                _x1 = _x0;
                _x0 = Math.Max(tmpX, _minX);

                ps = Position.OnPointBottomLeft;
            }
            else if (_x1 + dx > _x0 && _y1 + dy <= _y0)
            {
                var tmpY = _y1 + dy;
                _y1 = _y0;
                _y0 = Math.Max(tmpY, _minY);

                ps = Position.OnPointTopRight;
            }
            else
            {
                // Both moved sides are capped at the region maximums.
                if (_x1 + dx > _maxX)
                {
                    _x1 = _maxX;
                }
                else
                {
                    _x1 += dx;
                }

                if (_y1 + dy > _maxY)
                {
                    _y1 = _maxY;
                }
                else
                {
                    _y1 += dy;
                }
            }

            // The width and depth are recomputed after every case.
            _width = Math.Abs(_x1 - _x0);
            _depth = Math.Abs(_y1 - _y0);
        }
        #endregion
    }
}
