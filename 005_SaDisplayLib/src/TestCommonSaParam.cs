/*
 * Supplies a fixed set of analyser settings for a 1001-point sweep from 100 MHz to 1 GHz. It also
 * generates random traces with those settings, so the display can be tried without an instrument.
 */
using System;

namespace SaDisplayLib
{
    /// <summary>
    /// 典型的な掃引の設定 (100 MHz - 1 GHz, 1001 pts) とテスト用トレース。
    /// </summary>
    public class TestCommonSaParam : ICommonSaParam
    {
        private static readonly Random random = new Random();

        public int Att { get; set; } = 10;
        public int Ref { get; set; } = 0;
        public int SWT { get; set; } = 50;
        public int RBW { get; set; } = 100000;
        public int VBW { get; set; } = 100000;
        public int SweepPoints { get; set; } = 1001;
        public int SweepCount { get; set; } = 1;
        public long StartHz { get; set; } = 100000000;
        public long StopHz { get; set; } = 1000000000;
        public bool AutoAtt { get; set; } = true;
        public bool AutoSWT { get; set; } = true;
        public bool AutoRBW { get; set; } = true;
        public bool AutoVBW { get; set; } = true;

        /// <summary>
        /// Noise 70 to 80 dB under the reference, and three signals at random points and levels.
        /// </summary>
        public static TraceParam CreateTestTraceParam()
        {
            TestCommonSaParam param = new TestCommonSaParam();
            double[] trace = new double[param.SweepPoints];
            for (int i = 0; i < trace.Length; i++)
                trace[i] = param.Ref - 80 + random.NextDouble() * 10;
            for (int n = 0; n < 3; n++)
            {
                int center = random.Next(trace.Length);
                // Each signal peaks between Ref - 10 and just above Ref - 60, for example -30.
                double level = param.Ref - 10 - random.NextDouble() * 50;
                // The window of 11 points around the centre is cut off at both ends of the trace,
                // so a centre of 0 only touches points 0 to 5.
                for (int i = Math.Max(0, center - 5); i <= Math.Min(trace.Length - 1, center + 5); i++)
                    trace[i] = Math.Max(trace[i], level - 6 * Math.Abs(i - center));
            }
            return new TraceParam { Trace = trace };
        }
    }
}
