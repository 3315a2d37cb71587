/*
 * Keeps spectra measured on a regular 3D grid, with per-axis tables that map each grid coordinate
 * to its step number along that axis. SetBound must run first to build the tables from the
 * measurement area and the pitches. Add(x, y, z, r, values) then accepts only coordinates found in
 * them. XY, XZ and YZ select the spectra at one fixed coordinate and direction, take each one's
 * peak level over a ratio range, and place it in a 2D array sized by the table counts.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WM7x00Data
{
    [Serializable]
    public class SpectrumCollection : List<Spectrum>
    {
        /// <summary>
        /// Keys are grid coordinates and values are their zero-based step numbers; the entry counts
        /// give the array dimensions used by the slice methods.
        /// </summary>
        private readonly Dictionary<int, int> indexesX = new Dictionary<int, int>();
        private readonly Dictionary<int, int> indexesY = new Dictionary<int, int>();
        private readonly Dictionary<int, int> indexesZ = new Dictionary<int, int>();

        public int CountX => indexesX.Count;

        public int CountY => indexesY.Count;

        public int CountZ => indexesZ.Count;

        public void SetBound(SettingInfo configuration)
        {
            if (configuration == null)
            {
                throw new ArgumentNullException(nameof(configuration));
            }

            if (configuration.MeasureArea == null)
            {
                throw new ArgumentException(nameof(configuration.MeasureArea));
            }

            var measureArea = configuration.MeasureArea;
            var pitchX = configuration.PitchX;
            var pitchY = configuration.PitchY;
            var pitchZ = configuration.PitchZ;

            // Clearing first makes a repeated call replace the grid; spectra already in the list
            // stay but may no longer match the tables.
            indexesX.Clear();
            indexesY.Clear();
            indexesZ.Clear();

            // Coordinates step from X0 by the pitch while not above X1, so X1 is included only if
            // it falls on a step: X0 0, X1 10, pitch 3 gives keys 0, 3, 6, 9 with indexes 0 to 3.
            // A pitch of 0 repeats the same key, and Dictionary.Add throws on it.
            for (int i = 0, v = measureArea.X0; v <= measureArea.X1; i++, v += pitchX)
            {
                indexesX.Add(v, i);
            }

            for (int i = 0, v = measureArea.Y0; v <= measureArea.Y1; i++, v += pitchY)
            {
                indexesY.Add(v, i);
            }

            for (int i = 0, v = measureArea.Z0; v <= measureArea.Z1; i++, v += pitchZ)
            {
                indexesZ.Add(v, i);
            }
        }

        /// <summary>
        /// Checks every coordinate against the tables built by SetBound and requires at least two
        /// levels; the inherited Add(Spectrum) does none of these checks.
        /// </summary>
        public void Add(int x, int y, int z, int r, double[] values)
        {
            if (!indexesX.ContainsKey(x))
            {
                throw new ArgumentException(nameof(x));
            }

            if (!indexesY.ContainsKey(y))
            {
                throw new ArgumentException(nameof(y));
            }

            if (!indexesZ.ContainsKey(z))
            {
                throw new ArgumentException(nameof(z));
            }

            if (!DirectionCollection.IsValid(r))
            {
                throw new ArgumentException(nameof(r));
            }

            if (values == null)
            {
                throw new ArgumentNullException(nameof(values));
            }

            if (values.Length < 2)
            {
                throw new ArgumentException(nameof(values));
            }

            var spectrum = new Spectrum(x, y, z, r, values);
            Add(spectrum);
        }

        /// <summary>
        /// Result is indexed [x step, y step]. Each cell is addressed directly, so the ordering
        /// only matters when two spectra share a cell; LINQ's stable sort keeps insertion order, so
        /// the later-added one wins.
        /// </summary>
        public double?[,] XY(int z, int r, double startRatio, double endRatio)
        {
            var data =
                from item in this
                where item.Z == z && item.R == r
                orderby item.Y, item.X
                select item;

            // Cells with no matching spectrum stay null; for example, CountX 4 and CountY 3 give a
            // 4 by 3 array.
            var values = new double?[CountX, CountY];

            foreach (var item in data)
            {
                //値判定
                if (!indexesX.ContainsKey(item.X) || !indexesY.ContainsKey(item.Y))
                {
                    continue;
                }

                //順番に配置
                var x = indexesX[item.X];
                var y = indexesY[item.Y];
                // Ratio errors thrown by PeakLevel are not caught, so one invalid ratio pair fails
                // the whole slice.
                values[x, y] = item.PeakLevel(startRatio, endRatio);
            }

            return values;
        }

        /// <summary>
        /// Same procedure as XY with Y fixed, giving an array indexed [x step, z step].
        /// </summary>
        public double?[,] XZ(int y, int r, double startRatio, double endRatio)
        {
            var data =
                from item in this
                where item.Y == y && item.R == r
                orderby item.Z, item.X
                select item;

            var values = new double?[CountX, CountZ];

            foreach (var item in data)
            {
                //値判定
                if (!indexesX.ContainsKey(item.X) || !indexesZ.ContainsKey(item.Z))
                {
                    continue;
                }

                //順番に配置
                var x = indexesX[item.X];
                var z = indexesZ[item.Z];
                values[x, z] = item.PeakLevel(startRatio, endRatio);
            }

            return values;
        }

        /// <summary>
        /// Same procedure as XY with X fixed, giving an array indexed [y step, z step].
        /// </summary>
        public double?[,] YZ(int x, int r, double startRatio, double endRatio)
        {
            var data =
                from item in this
                where item.X == x && item.R == r
                orderby item.Z, item.Y
                select item;

            var values = new double?[CountY, CountZ];

            foreach (var item in data)
            {
                //値判定
                if (!indexesY.ContainsKey(item.Y) || !indexesZ.ContainsKey(item.Z))
                {
                    continue;
                }

                //順番に配置
                var y = indexesY[item.Y];
                var z = indexesZ[item.Z];
                values[y, z] = item.PeakLevel(startRatio, endRatio);
            }

            return values;
        }
    }
}
