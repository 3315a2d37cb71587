namespace SaDisplayLib
{
    /// <summary>
    /// SA共通パラメータを定義します
    /// </summary>
    public interface ICommonSaParam
    {
        /// <summary>
        /// アッテネータ量を [mdB] を単位として指定します。
        /// </summary>
        int Att { get; set; }
        /// <summary>
        /// 垂直方向の基準レベルを [mdB] を単位として指定します。
        /// </summary>
        int Ref { get; set; }
        /// <summary>
        /// 掃引時間を [ms] を単位として指定します。
        /// </summary>
        int SWT { get; set; }
        /// <summary>
        /// 分解能帯域幅 [mHz 単位] を設定します。
        /// </summary>
        int RBW { get; set; }
        /// <summary>
        /// ビデオ帯域幅 [mHz 単位] を設定します。
        /// </summary>
        int VBW { get; set; }
        /// <summary>
        /// 表示点数を指定します。
        /// </summary>
        int SweepPoints { get; set; }
        /// <summary>
        /// 掃引平均回数を指定します。
        /// </summary>
        int SweepCount { get; set; }
        /// <summary>
        /// 開始周波数を [mHz] を単位として指定します。
        /// </summary>
        long StartHz { get; set; }
        /// <summary>
        /// 終了周波数を [mHz] を単位として指定します。
        /// </summary>
        long StopHz { get; set; }
        /// <summary>
        /// アッテネータ量を自動設定にします。
        /// </summary>
        bool AutoAtt { get; set; }
        /// <summary>
        /// 掃引時間を自動設定にします。
        /// </summary>
        bool AutoSWT { get; set; }
        /// <summary>
        /// RBWを自動設定にします。
        /// </summary>
        bool AutoRBW { get; set; }
        /// <summary>
        /// VBWを自動設定にします。
        /// </summary>
        bool AutoVBW { get; set; }

    }
}
