/*
 * Converts a spectrum-analyzer parameter object that holds its settings as text into the numeric
 * ICommonSaParam form, parsing each value once in the constructor and scaling it by a unit factor.
 */
using System;
using SaDisplayLib;

namespace EmcScan3DViewer
{
    internal class SAParamWrapper : ICommonSaParam
    {
        const double k = 1000.0;
        const double M = 1000000.0;
        public int Att { get; set; }

        public int Ref { get; set; }

        public int SWT { get; set; }

        public int RBW { get; set; }

        public int VBW { get; set; }

        public int SweepPoints { get; set; }

        public int SweepCount { get; set; }

        public long StartHz { get; set; }

        public long StopHz { get; set; }

        public bool AutoAtt { get; set; }

        public bool AutoSWT { get; set; }

        public bool AutoRBW { get; set; }

        public bool AutoVBW { get; set; }

        public SAParamWrapper(EmcScan.ClassSaParameter obj)
        {
            Att = ParseValue(obj.AttDb, 1.0);
            Ref = ParseValue(obj.ReferenceLevelDbm, 1.0);
            SWT = ParseValue(obj.SweepTimeS, 1.0);
            // Bandwidth text is scaled by k, so "3" becomes 3000.
            RBW = ParseValue(obj.Rbw, k);
            VBW = ParseValue(obj.Vbw, k);
            SweepPoints = ParseValue(obj.TracePoint, 1.0);
            SweepCount = ParseValue(obj.SweepCount, 1.0);
            // Frequencies use long because scaling by M soon exceeds int range: "6000" gives
            // 6,000,000,000.
            StartHz = ParseLongValue(obj.FreqStart, M);
            StopHz = ParseLongValue(obj.FreqStop, M);
            AutoAtt = obj.AttAuto;
            AutoSWT = obj.SweepTimeAuto;
            AutoRBW = obj.RbwAuto;
            AutoVBW = obj.VbwAuto;
        }

        protected int ParseValue(string value, double prefixValue)
        {
            double result;
            // If parsing fails, including on null or empty text, result stays 0, so the property
            // becomes 0.
            Double.TryParse(value, out result);
            // The cast truncates toward zero, so "2.7" with a factor of 1 yields 2.
            return (int)(result * prefixValue);
        }

        protected long ParseLongValue(string value, double prefixValue)
        {
            double result;
            // Parses and truncates as ParseValue does, but returns long so that scaled frequencies
            // fit.
            Double.TryParse(value, out result);
            return (long)(result * prefixValue);
        }
    }
}
