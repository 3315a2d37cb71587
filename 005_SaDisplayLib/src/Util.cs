// 調整する場合は各クラスのFormatパターンを変更すること

namespace SaDisplayLib
{
    /// <summary>
    /// Static text formatters for values shown on the display; each uses string.Format, so numbers
    /// follow the current culture.
    /// </summary>
    static class Util
    {
        internal static class Freq
        {
            private static readonly decimal Kilo = 1000, Mega = 1000 * 1000, Giga = 1000 * 1000 * 1000;
            private const string FormatHz = "{0} Hz";
            private const string FormatkHz = "{0} kHz";
            private const string FormatMHz = "{0} MHz";
            private const string FormatGHz = "{0} GHz";
            /// <summary>
            /// Picks the largest unit the value reaches and divides in decimal, which keeps the
            /// full fraction: 2,500,000,000 gives 2.5 GHz and 1,234,567 gives 1.234567 MHz. Values
            /// under 1000, negatives included, stay in Hz.
            /// </summary>
            internal static string GetText(long value)
            {
               string text;
               if (Giga <= value)
                {
                    text = string.Format(FormatGHz, value / Giga);
                }
                else if (Mega <= value)
                {
                    text = string.Format(FormatMHz, value / Mega);
                }
                else if (Kilo <= value)
                {
                    text = string.Format(FormatkHz, value / Kilo);
                }
                else
                {
                    text = string.Format(FormatHz, value);
                }
                return text;
            }
        }
        internal static class Time
        {
            private static readonly decimal thousand = 1000;
            private const string FormatSec = "{0} s";
            private const string FormatMilliSec = "{0} ms";
            /// <summary>
            /// Values from 1000 up become seconds with a decimal fraction (1500 gives 1.5 s);
            /// smaller values stay in ms.
            /// </summary>
            internal static string GetText(int value)
            {
               string text;
               if (thousand <= value)
                {
                    text = string.Format(FormatSec, value / thousand);
                }
                else
                {
                    text = string.Format(FormatMilliSec, value);
                }
                return text;
            }
        }

        internal static class Pts
        {
            private const string FormatPts = "{0} pts";
            internal static string GetText(int value)
            {
                return string.Format(FormatPts, value);
            }
        }

        internal static class Att
        {
            private const string FormatAtt = "{0} dB";
            internal static string GetText(int value)
            {
                return string.Format(FormatAtt, value);
            }
        }

        internal static class Level
        {
            // LevelUnitType と対になっている。片方を編集するときはもう片方も合わせる。
            private const string space = " ";
            /// <summary>
            /// Adds the unit's enum value as an offset and appends the enum name: -30 gives 77
            /// dBuV, and dBm leaves the level unchanged.
            /// </summary>
            internal static string GetText(int level, LevelUnitType unit)
            {
                return (level + (int)unit).ToString() + space + unit.ToString();
            }
            /// <summary>
            /// Double levels always show two decimals.
            /// </summary>
            internal static string GetText(double level, LevelUnitType unit)
            {
                return (level + (int)unit).ToString("0.00") + space + unit.ToString();
            }
            /// <summary>
            /// Decimal levels show at most one decimal: -30.26 in dBuV gives 76.7 dBuV.
            /// </summary>
            internal static string GetText(decimal level, LevelUnitType unit)
            {
                return (level + (int)unit).ToString("0.#") + space + unit.ToString();
            }
        }
    }

}
