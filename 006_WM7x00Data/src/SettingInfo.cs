/*
 * Holds a measurement's settings: a mapping area, an ordered list of exclusion areas, pitches,
 * directions, the probe and band, and display colours. Hit testing checks exclusion areas from the
 * last entry back to the first, then the mapping area. It reports index 0 for the mapping area, n
 * for the nth exclusion area and -1 for none, the same scheme GetArea and GetAreaCount use.
 * MeasureHere and GetMaxZOnRange use each area's Z0, its Measure flag and optional probe shapes to
 * decide whether a point at height z can be measured and what height a range reaches. Dispose
 * nulls the members, after which most lookups report no area.
 */
using EmcScan;
using System;
using System.Drawing;

namespace WM7x00Data
{
    /// <summary>
    /// 測定設定情報
    /// </summary>
    [Serializable]
    public class SettingInfo : IDisposable
    {
        #region メンバ変数
        /// <summary> 対象物写真 </summary>
        public PhotoInfo Photo;
        /// <summary> マッピング領域設定 </summary>
        public AreaInfo MeasureArea;
        /// <summary> 測定除外領域設定 </summary>
        public ExcludeAreaCollection ExcludeArea;
        /// <summary> 測定Xピッチ </summary>
        public int PitchX;
        /// <summary> 測定Yピッチ </summary>
        public int PitchY;
        /// <summary> 測定Zピッチ </summary>
        public int PitchZ;
        /// <summary> 測定方向 </summary>
        public DirectionCollection Direction;
        /// <summary> プローブ名称 </summary>
        public string ProbeName;
        /// <summary> 周波数帯域 </summary>
        public ClassSaParameter Band;

        /// <summary> 測定領域配色 </summary>
        public Color ColorMeasureArea = Color.Blue;
        /// <summary> 測定除外領域配色 </summary>
        public Color ColorExcludeArea = Color.Green;
        /// <summary> 十字カーソル配色 </summary>
        public Color ColorCrossCursor = Color.Yellow;
        #endregion

        #region 状態
        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public SettingInfo()
        {
            // Every reference member is created here, so a new instance has no null collections.
            Photo = new PhotoInfo();
            MeasureArea = new AreaInfo();
            ExcludeArea = new ExcludeAreaCollection();
            Direction = new DirectionCollection();
            Band = new ClassSaParameter();
        }

        /// <summary>
        /// 保有するメモリを開放する
        /// </summary>
        public void Dispose()
        {
            // Dispose releases the photo's image directly, then drops all references.
            if (Photo?.Image != null)
            {
                Photo.Image.Dispose();
                Photo.Image = null;
            }

            Photo = null;
            MeasureArea = null;
            ExcludeArea?.Clear();
            ExcludeArea = null;
            ProbeName = null;
            Direction?.Clear();
            Direction = null;
            Band = null;
        }

        /// <summary>
        /// マッピング領域を解除する
        /// </summary>
        public void ClearMeasureArea()
        {
            // A fresh AreaInfo has zero coordinates and an unbounded region.
            MeasureArea = new AreaInfo();
        }
        #endregion

        #region 判定
        /// <summary>
        /// 指定位置が含まれる矩形番号を返す
        /// 0　＝　マッピング領域
        /// 1　～　測定除外領域
        /// </summary>
        /// <param name="tolerance"> 判定範囲 </param>
        public void Contains(int x, int y, int tolerance, out int index, out Position position)
        {
            // Without a mapping area the result is -1 and OutsideArea, even if exclusion areas
            // exist.
            if (MeasureArea != null)
            {
                //  最上位の測定除外領域から順に位置を判定する
                if (0 < ExcludeArea?.Count)
                {
                    // Later entries take precedence, so overlapping exclusion areas resolve to the
                    // highest index.
                    for (int i = ExcludeArea.Count - 1; 0 <= i; i--)
                    {
                        position = ExcludeArea[i].ContainsXY(x, y, tolerance);
                        // ContainsXY gives 0 when either axis is outside, and a positive value
                        // when the point is on or inside within the tolerance.
                        if (0 < position)
                        {
                            // The index is shifted by one so that 0 stays free for the mapping
                            // area. GetArea reverses this shift.
                            index = i + 1;
                            return;
                        }
                    }
                }

                // 測定除外領域の中でなければ測定領域を判定する
                position = MeasureArea.ContainsXY(x, y, tolerance);
                if (0 < position)
                {
                    index = 0;
                    return;
                }
            }

            // どこでもなければ、-1が返る
            position = Position.OutsideArea;
            index = -1;
        }

        /// <summary>
        /// 指定位置が含まれる矩形番号を返す
        /// 0　＝　マッピング領域
        /// 1　～　測定除外領域
        /// </summary>
        /// <param name="tolerance"> 判定範囲 </param>
        public int Contains(int x, int y, int tolerance)
        {
            // This wrapper discards the position and keeps only the index.
            Contains(x, y, tolerance, out int index, out Position position);
            return index;
        }

        /// <summary>
        /// 指定位置が含まれる矩形番号を返す
        /// 0　＝　マッピング領域
        /// 1　～　測定除外領域
        /// </summary>
        /// <param name="tolerance"> 判定範囲 </param>
        public int Contains(int x, int y, int tolerance, out Position position)
        {
            // This wrapper returns the index and passes the position through.
            Contains(x, y, tolerance, out int index, out position);
            return index;
        }

        /// <summary>
        /// 指定位置で測定するかを判定する
        /// </summary>
        /// <param name="tolerance"> 判定範囲 </param>
        public bool MeasureHere(int x, int y, int z, int tolerance)
        {
            // マッピング領域内か
            if ((MeasureArea?.ContainsXY(x, y, 0) ?? Position.OutsideArea) == Position.OutsideArea)
            {
                // マッピング領域外
                return false;
            }

            // Every exclusion area containing the point must allow measurement, and the first one
            // that refuses ends the check.
            for (int i = 0; i < (ExcludeArea?.Count ?? 0); i++)
            {
                ExcludeAreaInfo area = ExcludeArea[i];
                if (area is null) continue;
                Position position = area.ContainsXY(x, y, tolerance);
                // Areas that do not contain the point within the tolerance are skipped.
                if (0 >= position) continue;

                // An area with Measure false blocks every height.
                if (!area.Measure)
                {
                    // 測定除外領域内で、かつ、測定しないのであれば、測定範囲外
                    return false;
                }

                // 以下、測定除外領域内で、かつ、測定するとき
                if (z < area.Z0)
                {
                    // 測定除外領域と重なっているのであれば、測定範囲外
                    return false;
                }
            }
            // The point is inside the mapping area and no exclusion area rejected it.
            return true;
        }

        /// <summary>
        /// 指定位置で、探索アンテナ形状を考慮して測定するかを判定する
        /// </summary>
        /// <param name="shapes"> 探索アンテナ形状 </param>
        public bool MeasureHere(int x, int y, int z, params Shape[] shapes)
        {
            // マッピング領域内か
            if ((MeasureArea?.ContainsXY(x, y, 0) ?? Position.OutsideArea) == Position.OutsideArea)
            {
                // マッピング領域外
                return false;
            }

            // 高さでソートする
            if (0 != shapes.Length)
            {
                // This sorts the caller's array in place, by ascending height.
                Array.Sort(shapes, (Shape s1, Shape s2) => s1.Height - s2.Height);
            }

            // 測定除外領域上の既測定・測定予定高さを考慮する - そのため順次判定することになる
            for (int i = 0; i < (ExcludeArea?.Count ?? 0); i++)
            {
                // relative is the measuring height above the area's Z0. For example, z=30 over
                // Z0=40 gives -10.
                ExcludeAreaInfo area = ExcludeArea?[i];
                int areaZ0 = area?.Z0 ?? 0;
                int relative = z - areaZ0;
                // Directly above the area, a point is rejected if the area is not measured or if z
                // is below Z0.
                if (area != null && area.ContainsXY(x, y, 0) != Position.OutsideArea)
                {
                    // 除外領域内かつ、測定時の厚み考慮なし
                    if (!area.Measure || relative < 0) return false;
                }

                // 測定時の厚みを考慮する
                foreach (Shape shape in shapes)
                {
                    // For a point within a shape's radius of the area, the shape's height is added
                    // to the relative height. With Z0=40, z=30 and a shape height of 5, the result
                    // is -5, so the point is rejected.
                    if (area != null && area.ContainsXY(x, y, shape.Radius) != Position.OutsideArea)
                    {
                        // 除外領域付近
                        int height = relative + shape.Height;
                        if (height < 0) return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// 値の最大値
        /// </summary>
        /// <param name="tolerance"> 判定範囲 </param>
        public int GetMaxZOnRange(int x0, int y0, int x1, int y1, int tolerance)
        {
            // -1 means no area overlaps the range.
            int z = -1;
            // The local function below raises the captured z, so the mapping area and all
            // exclusion areas feed one maximum.
            IncludeArea(MeasureArea);
            if (0 < ExcludeArea?.Count)
            {
                for (int i = ExcludeArea.Count - 1; 0 <= i; i--)
                {
                    IncludeArea(ExcludeArea[i]);
                }
            }
            return z;

            void IncludeArea(AreaInfo area)
            {
                // IsOverlapXY uses strict comparisons, so rectangles that only touch do not count
                // unless the tolerance widens them.
                if (area?.IsOverlapXY(x0, y0, x1, y1, tolerance) ?? false)
                {
                    z = Math.Max(z, area.Z0);
                }
            }
        }

        public int GetMaxZOnRange(int x0, int y0, int x1, int y1, params Shape[] shapes)
        {
            // -1 is the result when no area yields a height of zero or more.
            int maxZ = -1;
            // メインエリア
            IncludeArea(MeasureArea);

            // 除外エリア
            if (0 < ExcludeArea?.Count)
            {
                foreach (ExcludeAreaInfo area in ExcludeArea)
                {
                    IncludeArea(area);
                }
            }
            return maxZ;

            void IncludeArea(AreaInfo area)
            {
                // A negative result, whether a miss or a height pushed below zero by a shape, is
                // ignored.
                int z = GetZOnRange(area, x0, y0, x1, y1, shapes);
                if (0 <= z)
                {
                    maxZ = Math.Max(maxZ, z);
                }
            }
        }

        /// <summary>
        /// 形状なしあれば形状なしで判定する
        /// あるいは、与えられた各形状で判定する
        /// </summary>
        protected int GetZOnRange(AreaInfo area, int x0, int y0, int x1, int y1, params Shape[] shapes)
        {
            // 正対した場合、
            bool IsHit(int tolerance, out int value)
            {
                // The overlap test is widened by the given tolerance, which is 0 for the direct
                // test and the shape radius for shape tests.
                if (area?.IsOverlapXY(x0, y0, x1, y1, tolerance) ?? false)
                {
                    // 正対する領域のうち、もっとも高い位置を返す
                    value = area.Z0;
                    return true;
                }
                value = -1;
                return false;
            }

            // 測定探索子正対
            if (IsHit(0, out int z)) return z;

            // 形状があれば、各形状で判定する
            if (0 != shapes.Length)
            {
                // 高さでソートする
                Array.Sort(shapes, (Shape s1, Shape s2) => s1.Height - s2.Height);
                // The shortest shape whose radius reaches the area decides the result, which is Z0
                // minus that shape's height. With Z0=50 and heights 10 and 20, a hit on the first
                // shape gives 40.
                foreach (Shape shape in shapes)
                {
                    if (IsHit(shape.Radius, out z))
                    {
                        return z - shape.Height;
                    }
                }
            }
            // Neither the direct test nor any shape reached the area.
            return -1;
        }
        #endregion

        #region Get

        /// <summary>
        /// マッピング領域及び測定除外領域を取得する
        /// </summary>
        /// <param name="index"> 0 　＝　マッピング領域, 1 ～　測定除外領域 </param>
        public AreaInfo GetArea(int index)
        {
            // Indices follow the scheme Contains returns. An index past the end, a negative index
            // or a missing collection yields null.
            if (index == 0)
            {
                return MeasureArea;
            }
            if (0 < index && index <= (ExcludeArea?.Count ?? 0))
            {
                return ExcludeArea[index - 1];
            }
            else return null;
        }

        /// <summary>
        /// マッピング領域＋測定除外領域の総数を取得する
        /// </summary>
        public int GetAreaCount()
        {
            // Without a mapping area the count is 0, even if exclusion areas exist.
            if (MeasureArea == null) return 0;
            else return 1 + (ExcludeArea?.Count ?? 0);
        }
        #endregion
    }
}
