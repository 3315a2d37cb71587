namespace WM7x00Data
{
    #region  Enum

    /// <summary>
    /// Where a point lies relative to a rectangular area: corner, edge, inside or outside.
    /// </summary>
    public enum Position
    {
        OutsideArea = 0, // 枠外
        OnPointTopLeft = 1, // 左上点上
        OnPointTopRight = 2, // 右上点上
        OnLineTop = 3, // 上線上
        OnPointBottomLeft = 4, // 左下点上
        OnPointBottomRight = 5, // 右下点上
        OnLineBottom = 6, // 下線上
        OnLineLeft = 7, // 左線上
        OnLineRight = 8, // 右線上
        InSideArea = 9, // 内側
    }

    #endregion
}
