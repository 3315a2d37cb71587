using System;
using System.Collections.Generic;

namespace WM7x00Data
{
    /// <summary>
    /// 探索アンテナ方向集合
    /// </summary>
    [Serializable]
    public class DirectionCollection : List<int>
    {
        #region メンバ変数
        /// <summary> 0° を正面とした状態 0 </summary>
        public const int Direction000 = 0;
        /// <summary> 0°から右回りに45° 45 </summary>
        public const int Direction045 = 45;
        /// <summary> 0°から右回りに90° 90 </summary>
        public const int Direction090 = 90;
        /// <summary> 0°から右回りに135° 135 </summary>
        public const int Direction135 = 135;
        /// <summary> 配列に格納できる値 </summary>
        protected readonly int[] allowedValues = new int[] { Direction000, Direction045, Direction090, Direction135 };
        #endregion

        #region プロパティ
        /// <summary> 配列に Direction000 が含まれるか </summary>
        public bool Contains000 { get { return Contains(Direction000); } }
        /// <summary> 配列に Direction045 が含まれるか </summary>
        public bool Contains045 { get { return Contains(Direction045); } }
        /// <summary> 配列に Direction090 が含まれるか </summary>
        public bool Contains090 { get { return Contains(Direction090); } }
        /// <summary> 配列に Direction135 が含まれるか </summary>
        public bool Contains135 { get { return Contains(Direction135); } }
        #endregion

        #region コンストラクタ
        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public DirectionCollection() { }
        #endregion

        #region メソッド
        /// <summary>
        /// 方向を登録する
        /// </summary>
        /// <param name="item"> 0 :000°・45 :045°・90 :090°・135 :135° のいずれか以外はデータ登録しない。 </param>
        public new void Add(int item)
        {
            if (Array.IndexOf(allowedValues, item) < 0) return;
            if (Contains(item)) return;
            base.Add(item);
            Sort();
        }

        /// <summary>
        /// 方向を削除する
        /// </summary>
        /// <param name="item">方向</param>
        public new void RemoveAll(int item)
        {
            base.RemoveAll((i) => i == item);
        }

        /// <summary>
        /// 方向の有無を切り替える
        /// </summary>
        /// <param name="direction"> 0 :000°・45 :045°・90 :090°・135 :135° のいずれか以外はデータ登録しない。 </param>
        /// <param name="enable"> true: 登録, false: 削除 </param>
        public void SetStatus(int direction, bool enable)
        {
            if (enable)
            {
                Add(direction);
            }
            else
            {
                RemoveAll(direction);
            }
        }

        /// <summary>
        /// 0° 方向の設定
        /// </summary>
        /// <param name="enable"> true: 有効化, false: 無効化 </param>
        public void Set000(bool enable) => SetStatus(Direction000, enable);
        /// <summary>
        /// 0°から右回りに45°方向の設定
        /// </summary>
        /// <param name="enable"> true: 有効化, false: 無効化 </param>
        public void Set045(bool enable) => SetStatus(Direction045, enable);
        /// <summary>
        /// 0°から右回りに90°方向の設定
        /// </summary>
        /// <param name="enable"> true: 有効化, false: 無効化 </param>
        public void Set090(bool enable) => SetStatus(Direction090, enable);
        /// <summary> 0°から右回りに135°方向の設定
        /// </summary>
        /// <param name="enable"> true: 有効化, false: 無効化 </param>
        public void Set135(bool enable) => SetStatus(Direction135, enable);

        /// <summary>
        /// 方向が有効であるか
        /// </summary>
        /// <param name="direction"> 0 : 000°, 45 : 045°, 90 : 090°, 135 : 135° </param>
        public static bool IsValid(int direction)
        {
            switch (direction)
            {
                case Direction000:
                case Direction045:
                case Direction090:
                case Direction135: return true;
                default: return false;
            }
        }
        #endregion
    }
}
