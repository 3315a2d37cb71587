using System;
using System.IO;
using EmcScan;
using WM7x00Data;

namespace ScanExample
{
    /// <summary>
    /// A near-field scan as a scanner runs it: the analyser is set up, a spectrum is swept at each
    /// grid point of the measure area, and the data is saved for the viewer.
    /// Usage: ScanExample.exe OUTPUT_FILE
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: ScanExample.exe OUTPUT_FILE");
                return 2;
            }

            // The analyser: the simulated one of the shipped definitions, on GPIB address 5.
            var sa = new ClassControlSA();
            sa.GetSaList(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Definition"));
            sa.SaName = "SimSA";
            sa.SaCond.InterfaceType = "GPIB";
            sa.SaCond.Addr = "5";
            sa.SaCond.FreqStart = "200";
            sa.SaCond.FreqStop = "300";
            sa.SaCond.TracePoint = "201";
            sa.Open();
            sa.Initialize();
            sa.Setup();

            // 5 x 4 positions, 1 mm apart, on two Z levels; an exclude area measured from Z 0.5 mm up.
            var data = new Data();
            SettingInfo settings = data.Settings;
            settings.MeasureArea.SetX0Y0Z0X1Y1Z1(0, 0, 0, 4000, 3000, 1000);
            settings.PitchX = settings.PitchY = settings.PitchZ = 1000;
            var exclude = new ExcludeAreaInfo { Measure = true };
            exclude.SetX0Y0Z0X1Y1Z1(1000, 1000, 500, 2000, 2000, 800);
            settings.ExcludeArea.Add(exclude);
            settings.Direction.Add(DirectionCollection.Direction000);
            settings.ProbeName = "Simulated probe";
            data.Result.SetBound(settings);

            for (int z = 0; z <= 1000; z += settings.PitchZ)
                for (int y = 0; y <= 3000; y += settings.PitchY)
                    for (int x = 0; x <= 4000; x += settings.PitchX)
                    {
                        if (!settings.MeasureHere(x, y, z, 0)) continue;
                        double[] trace = null;
                        sa.Sweep();
                        sa.GetTrace(ref trace);
                        data.Result.Add(x, y, z, DirectionCollection.Direction000, trace);
                    }

            settings.Band = new ClassSaParameter(sa.SaCond);
            sa.Close();
            FileManager.SaveToBinaryFile(args[0], data);

            // The peak map of the lower level; "-" where nothing was measured.
            double?[,] map = data.Result.XY(0, DirectionCollection.Direction000, 0, 1);
            Console.WriteLine("{0} spectra saved to {1}. Peak levels at Z 0 [dBm]:", data.Result.Count, args[0]);
            for (int iy = 0; iy < map.GetLength(1); iy++)
            {
                for (int ix = 0; ix < map.GetLength(0); ix++)
                    Console.Write("{0,8}", map[ix, iy]?.ToString("0.0") ?? "-");
                Console.WriteLine();
            }
            return 0;
        }
    }
}
