using System;

namespace WM7x00Data
{
    /// <summary>
    /// マッピング対象外のエリア
    /// </summary>
    /// <remarks>
    /// 確かに無駄な判定かもしれないが、不測の事態をすべて包含することは不可能であるから
    /// 読込だけであっても取得する情報と書込む情報は同じにする
    /// </remarks>
    [Serializable]
    public class ExcludeAreaInfo : AreaInfo
    {
        private bool _measure;
        /// <summary> そもそも測定するか否か </summary>
        public bool Measure
        {
            get => _measure;
            set
            {
                if (!value) MeasureHeight = _height;
                _measure = value;
            }
        }

        /// <summary> 測定する場合の余裕・測定可能高さ </summary>
        /// <remarks> 測定しない場合は０で、Z座標の高さを与える </remarks>
        public int MeasureHeight { get; set; }

        public ExcludeAreaInfo()
        {
            this.MeasureHeight = _height;
        }

        /// <summary>
        /// マッピング可能なXYの最大値・最小値を設定するコンストラクタ
        /// </summary>
        /// <param name="minX"> マッピング領域のXの最小値 </param>
        /// <param name="minY"> マッピング領域のYの最小値 </param>
        /// <param name="maxX"> マッピング領域のXの最大値 </param>
        /// <param name="maxY"> マッピング領域のYの最大値 </param>
        public ExcludeAreaInfo(int minX, int minY, int maxX, int maxY) : this()
        {
            _minX = minX;
            _minY = minY;
            _maxX = maxX;
            _maxY = maxY;
        }
    }
}
