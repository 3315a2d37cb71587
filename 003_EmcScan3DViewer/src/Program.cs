/*
 * Opens a measurement file named on the command line and shows its spectra in a spectrum window.
 * CreateDisplay loads the file, casts it to Data, gives the window the analyser settings of the
 * file's band and adds one trace for each spectrum of the result.
 */
using System;
using System.Windows.Forms;
using SaDisplayLib;
using WM7x00Data;

namespace EmcScan3DViewer
{
    static class Program
    {
        /// <summary>
        /// 保存した測定データファイルを開いて表示します。
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // Run blocks until the display window is closed.
            Application.Run(CreateDisplay(args[0]));
        }

        /// <summary>
        /// The band's settings and one trace per spectrum of the file.
        /// </summary>
        internal static SaDisplay CreateDisplay(string path)
        {
            Data data = (Data)FileManager.LoadFromBinaryFile(path);
            SaDisplay display = new SaDisplay();
            display.Param = new SAParamWrapper(data.Settings.Band);
            foreach (Spectrum spectrum in data.Result)
            {
                display.Add(new TraceParam { Trace = spectrum.Values });
            }
            return display;
        }
    }
}
