/*
 * Saves a scan with FileManager and opens it with Program.CreateDisplay. It checks that the band's
 * text settings become numeric analyser parameters and that each stored spectrum becomes one
 * trace.
 */
using System.IO;
using EmcScan;
using EmcScan3DViewer;
using SaDisplayLib;
using WM7x00Data;
using Xunit;

namespace EmcScan3DViewer.Tests
{
    public class ViewerTests
    {
        [Fact]
        public void SavedScanOpensWithItsBandAndOneTracePerSpectrum()
        {
            var data = new Data();
            data.Settings.MeasureArea.SetX0Y0Z0X1Y1Z1(0, 0, 0, 1000, 1000, 1000);
            data.Settings.PitchX = data.Settings.PitchY = data.Settings.PitchZ = 1000;
            // Frequencies are given in MHz and bandwidths in kHz, as the Hz values asserted below
            // show: "200" becomes 200000000 and "120" becomes 120000.
            data.Settings.Band = new ClassSaParameter
            {
                FreqStart = "200", FreqStop = "3000", Rbw = "120", Vbw = "30", SweepTimeS = "25",
                TracePoint = "3", ReferenceLevelDbm = "-10", AttDb = "20", AttAuto = true,
            };
            data.Result.SetBound(data.Settings);
            data.Result.Add(0, 0, 0, 0, new[] { -50.0, -20.0, -40.0 });
            data.Result.Add(1000, 0, 0, 0, new[] { -55.0, -25.0, -45.0 });
            string path = Path.GetTempFileName();
            FileManager.SaveToBinaryFile(path, data);

            SaDisplay display = Program.CreateDisplay(path);
            File.Delete(path);
            ICommonSaParam p = display.Param;
            Assert.Equal(new[] { 200000000L, 3000000000L }, new[] { p.StartHz, p.StopHz });
            Assert.Equal(new[] { 120000, 30000, 25, 3, -10, 20 }, new[] { p.RBW, p.VBW, p.SWT, p.SweepPoints, p.Ref, p.Att });
            Assert.True(p.AutoAtt);
            // traceParamList is private, so it is read by reflection from the graph that is the
            // display's first child. traces[1] is the spectrum added at x 1000.
            var traces = (System.Collections.Generic.List<TraceParam>)typeof(TraceGraphBasic)
                .GetField("traceParamList", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                .GetValue(display.Controls[0]);
            Assert.Equal(2, traces.Count);
            Assert.Equal(-25.0, traces[1].Trace[1]);
        }
    }
}
