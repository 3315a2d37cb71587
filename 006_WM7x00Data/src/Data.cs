using System;

namespace WM7x00Data
{
    /// <summary>
    /// 測定データファイル情報
    /// </summary>
    [Serializable]
    public class Data
    {
        /// <summary>
        /// 測定情報
        /// </summary>
        public MeasurementInfomation Information { get; set; } = new MeasurementInfomation();
        /// <summary>
        /// 測定条件
        /// </summary>
        public SettingInfo Settings { get; set; } = new SettingInfo();
        /// <summary>
        /// 測定結果
        /// </summary>
        public SpectrumCollection Result = new SpectrumCollection();
    }
}
