namespace WM7x00Data
{
    /// <summary>
    /// 探索アンテナ形状
    /// </summary>
    public struct Shape
    {
        #region 変数
        /// <summary> 高さ </summary>
        public int Height;
        /// <summary> 半径 </summary>
        public int Radius;
        #endregion

        #region 状態
        /// <summary>
        /// 半径で初期化する
        /// </summary>
        /// <param name="height"> 高さ </param>
        /// <param name="radius"> 半径 </param>
        public static Shape FromRadius(int height, int radius)
        {
            Shape ret;
            ret.Height = height;
            ret.Radius = radius;
            return ret;
        }
        /// <summary>
        /// 直径で初期化する
        /// </summary>
        /// <param name="height"> 高さ </param>
        /// <param name="diameter"> 直径 </param>
        public static Shape FromDiameter(int height, int diameter)
        {
            Shape ret;
            ret.Height = height;
            ret.Radius = diameter / 2;
            return ret;
        }
        #endregion
    }
}
