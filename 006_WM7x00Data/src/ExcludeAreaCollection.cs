using System;
using System.Collections.Generic;

namespace WM7x00Data
{
    /// <summary>
    /// 測定除外領域集合
    /// </summary>
    [Serializable]
    public class ExcludeAreaCollection : List<ExcludeAreaInfo>
    {
        #region コンストラクタ
        /// <summary>
        /// 既定のコンストラクタ
        /// </summary>
        public ExcludeAreaCollection() { }
        #endregion
    }
}
