using System;

namespace WM7x00Data
{
    /// <summary>
    /// レベル換算
    /// </summary>
    public static class LevelCalculator
    {
        /// <summary>
        /// dBmをmWに変換する
        /// </summary>
        public static double dBm_mW(double v) => Math.Pow(10, v / 10);
        /// <summary>
        /// mWをdBmに変換する
        /// </summary>
        public static double mW_dBm(double v) => 10 * Math.Log10(v);
    }
}
