namespace SaDisplayLib
{
    /// <summary>
    /// Each value is the offset added to a dBm level; member names are shown as the unit text.
    /// </summary>
    public enum LevelUnitType
    {
        /// <summary>
        /// [dBm] = -30, [dBμV] = 77
        /// </summary>
        dBm = 0,
        /// <summary>
        /// [dBm] = -137, [dBμV] = -30
        /// </summary>
        dBuV = 137 - 30,
    }
}
