using System;

namespace WM7x00Data
{   
    /// <summary>
    /// 測定情報
    /// </summary>
    [Serializable]
    public class MeasurementInfomation
    {
        #region プロパティ

        /// <summary> 測定日 </summary>
        public DateTime Date { get; set; } = DateTime.Now;
        /// <summary> 製品型式 </summary>
        public string Model { get; set; }
        /// <summary> ロット </summary>
        public string Lot { get; set; }
        /// <summary> シリアル </summary>
        public string Serial { get; set; }
        /// <summary> 実施者 </summary>
        public string Operator { get; set; }
        /// <summary> 温度 </summary>
        public decimal Temperature { get; set; }
        /// <summary> 湿度 </summary>
        public decimal Humidity { get; set; }
        /// <summary> 備考 </summary>
        public string Comment { get; set; }
        #endregion
    }
}
