/*
 * Holds one measured spectrum as an array of levels tagged with four integer coordinates, and
 * finds the largest level in a chosen range of it. Every peak query ends in the index-range Peak,
 * which checks the bounds and scans the array. The whole-array and ratio forms only turn their
 * inputs into an index pair first. PeakIndex and PeakLevel call the matching Peak and discard one
 * of its two outputs.
 */
using System;

namespace WM7x00Data
{
    [Serializable]
    public class Spectrum
    {
        public int X
        {
            get;
            set;
        }

        public int Y
        {
            get;
            set;
        }

        public int Z
        {
            get;
            set;
        }

        public int R
        {
            get;
            set;
        }

        public double[] Values
        {
            get;
            set;
        }

        /// <summary>
        /// True only when no array is set; an empty array gives false here but a Length of 0.
        /// </summary>
        public bool IsNull
        {
            get => Values == null;
        }

        /// <summary>
        /// Falls back to 0 when Values is null, so the range checks in Peak throw
        /// ArgumentOutOfRangeException instead of touching the null array.
        /// </summary>
        public int Length
        {
            get => Values?.Length ?? 0;
        }

        public double this[int index]
        {
            get => Values[index];
        }

        public Spectrum(int x, int y, int z, int r, double[] values)
        {
            X = x;
            Y = y;
            Z = z;
            R = r;
            Values = values;
        }

        public void Peak(int startIndex, int endIndex, out int peakIndex, out double peakLevel)
        {
            // Both ends are inclusive and must lie in 0..Length-1; for a 5-element spectrum, 0 and
            // 4 are accepted and 5 is rejected.
            if (startIndex < 0 || Length <= startIndex)
            {
                throw new ArgumentOutOfRangeException(nameof(startIndex));
            }

            if (endIndex < 0 || Length <= endIndex)
            {
                throw new ArgumentOutOfRangeException(nameof(endIndex));
            }

            if (endIndex < startIndex)
            {
                throw new ArgumentException(nameof(startIndex) + nameof(endIndex));
            }

            if (Length == 0)
            {
                throw new InvalidOperationException(nameof(Values));
            }

            // Sentinel start values: if every value in the range is NaN or equals double.MinValue,
            // the strict comparison never succeeds and peakIndex stays int.MinValue.
            peakIndex = int.MinValue;
            peakLevel = double.MinValue;

            for (int i = startIndex; i <= endIndex; i++)
            {
                // The strict less-than keeps the first of equal maxima, so for values {1, 3, 3}
                // the peak index is 1.
                if (peakLevel < Values[i])
                {
                    peakIndex = i;
                    peakLevel = Values[i];
                }
            }
        }

        public void Peak(out int peakIndex, out double peakLevel)
        {
            if (Length == 0)
            {
                throw new InvalidOperationException(nameof(Values));
            }

            Peak(0, Length - 1, out peakIndex, out peakLevel);
        }

        public void Peak(double startRatio, double endRatio, out int peakIndex, out double peakLevel)
        {
            if (startRatio < 0 || 1 < startRatio)
            {
                throw new ArgumentOutOfRangeException(nameof(startRatio));
            }

            if (endRatio < 0 || 1 < endRatio)
            {
                throw new ArgumentOutOfRangeException(nameof(endRatio));
            }

            if (endRatio < startRatio)
            {
                throw new ArgumentException(nameof(startRatio) + nameof(endRatio));
            }

            if (Length == 0)
            {
                throw new InvalidOperationException(nameof(Values));
            }

            // Ratios are scaled onto 0..lastIndex and truncated toward zero: with Length 11,
            // ratios 0.25 and 0.75 give 2.5 and 7.5, so indices 2 and 7, scanned inclusively. A
            // ratio of 1 maps exactly to the last element.
            var lastIndex = Length - 1;

            var startIndex = (int)(startRatio * lastIndex);
            var endIndex = (int)(endRatio * lastIndex);

            Peak(startIndex, endIndex, out peakIndex, out peakLevel);
        }

        /// <summary>
        /// Each PeakIndex and PeakLevel overload throws the same exceptions as the Peak form it
        /// calls.
        /// </summary>
        public int PeakIndex(int startIndex, int endIndex)
        {
            Peak(startIndex, endIndex, out int peakIndex, out _);
            return peakIndex;
        }

        public int PeakIndex()
        {
            Peak(out int peakIndex, out _);
            return peakIndex;
        }

        public int PeakIndex(double startRatio, double endRatio)
        {
            Peak(startRatio, endRatio, out int peakIndex, out _);
            return peakIndex;
        }

        public double PeakLevel(int startIndex, int endIndex)
        {
            Peak(startIndex, endIndex, out _, out double peakLevel);
            return peakLevel;
        }

        public double PeakLevel()
        {
            Peak(out _, out double peakLevel);
            return peakLevel;
        }

        public double PeakLevel(double startRatio, double endRatio)
        {
            Peak(startRatio, endRatio, out _, out double peakLevel);
            return peakLevel;
        }
    }
}
