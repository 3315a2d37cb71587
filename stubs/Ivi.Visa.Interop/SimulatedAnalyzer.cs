// Stand-in for the instrument behind the VISA stand-in: one simulated SCPI spectrum analyser.
// It keeps what is written to it, answers queries of its settings, and sweeps a trace of noise
// under the reference level with one signal in it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Ivi.Visa.Interop
{
    internal class SimulatedAnalyzer
    {
        private const string Start = ":FREQ:STAR", Stop = ":FREQ:STOP", Center = ":FREQ:CENT", Span = ":FREQ:SPAN";
        private const double SignalHz = 250e6, SignalDbm = -30;

        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        private static readonly Regex Number = new Regex(@"^([-+]?(?:\d+\.?\d*|\.\d+)(?:E[-+]?\d+)?)\s*(GHZ|MHZ|KHZ|HZ|MS|US|S|DBM|DB)?$", RegexOptions.IgnoreCase);
        private static readonly Dictionary<string, double> Units = new Dictionary<string, double>
        {
            { "GHZ", 1e9 }, { "MHZ", 1e6 }, { "KHZ", 1e3 }, { "HZ", 1 }, { "MS", 1e-3 }, { "US", 1e-6 }, { "S", 1 }, { "DBM", 1 }, { "DB", 1 },
        };

        private readonly Dictionary<string, string> settings = new Dictionary<string, string>();
        private readonly Random random = new Random();
        private string reply;
        private double[] trace;
        private int marker;

        public SimulatedAnalyzer() { Reset(); }

        /// <summary>
        /// Fixed at 0 in this stub. An IEEE 488.2 instrument sets bits here, such as message
        /// available while a reply waits to be read.
        /// </summary>
        public short StatusByte { get { return 0; } }

        private double this[string key]
        {
            get { return double.Parse(settings[key], Inv); }
            set { settings[key] = value.ToString("R", Inv); }
        }

        private void Reset()
        {
            settings.Clear();
            string[] defaults =
            {
                ":FREQ:STAR 100MHZ", ":FREQ:STOP 1GHZ", ":DISP:WIND:TRAC:Y:RLEV 0", ":POW:ATT 10", ":POW:ATT:AUTO ON",
                ":BAND 100KHZ", ":BAND:AUTO ON", ":BAND:VID 100KHZ", ":BAND:VID:AUTO ON", ":SWE:TIME 50MS", ":SWE:TIME:AUTO ON",
                ":SWE:POIN 1001", ":DET POS", ":DISP:WIND:TRAC:MODE WRIT", ":AVER OFF", ":AVER:COUN 1", ":POW:GAIN OFF",
                ":INP:COUP AC", ":INIT:CONT ON", ":TRIG:SOUR IMM", ":TRIG:VID:SLOP POS", ":TRIG:EXT:SLOP POS", ":TRIG:VID:LEV -20",
                ":TRIG:DEL 0", ":FORM ASC",
            };
            foreach (string command in defaults) Write(command);
            trace = null;
        }

        public void Clear() { reply = null; }

        /// <summary>Takes one command line: "HEADER value" sets, "HEADER?" queries.</summary>
        public void Write(string line)
        {
            line = line.Trim();
            int space = line.IndexOf(' ');
            string header = (space < 0 ? line : line.Substring(0, space)).ToUpperInvariant();
            string argument = space < 0 ? "" : line.Substring(space + 1).Trim();

            if (header.EndsWith("?"))
            {
                reply = Query(header.TrimEnd('?'));
                return;
            }
            switch (header)
            {
                case "*RST": Reset(); break;
                case "*CLS": case ":ABOR": break;
                case ":INIT:IMM": case "*TRG": Sweep(); break;
                case ":CALC:MARK:MAX": marker = Peaks().First(); break;
                case ":CALC:MARK:MAX:NEXT":
                    // The highest peak below the marker's level, or the marker stays.
                    double level = Trace()[marker];
                    marker = Peaks().Where(i => trace[i] < level).DefaultIfEmpty(marker).First();
                    break;
                case ":CALC:MARK:X":
                    double hz = Value(argument);
                    marker = Enumerable.Range(0, Trace().Length).OrderBy(i => Math.Abs(FreqOf(i) - hz)).First();
                    break;
                default: Set(header, argument); break;
            }
        }

        /// <summary>The pending reply; a read with none times out.</summary>
        public string Read()
        {
            if (reply == null) throw new TimeoutException("VI_ERROR_TMO: Timeout expired before operation completed.");
            string r = reply;
            reply = null;
            return r;
        }

        private string Query(string header)
        {
            switch (header)
            {
                case "*IDN": return "SIM,SIMSA,0,1.0";
                case "*OPC": return "1";
                case "*STB": return StatusByte.ToString(Inv);
                case ":TRAC": case ":TRAC:DATA": return string.Join(",", Trace().Select(v => v.ToString("F2", Inv)));
                case ":CALC:MARK:X": Trace(); return FreqOf(marker).ToString("R", Inv);
                case ":CALC:MARK:Y": return Trace()[marker].ToString("F2", Inv);
            }
            string value;
            // This stub answers any header it does not know with "0". A SCPI instrument gives no
            // reply to an undefined header and queues an error instead.
            return settings.TryGetValue(header, out value) ? value : "0";
        }

        private void Set(string header, string argument)
        {
            if (!Number.IsMatch(argument))
            {
                settings[header] = argument;    // a word, kept as written
                return;
            }
            double value = Value(argument);
            this[header] = value;
            // A value set by hand turns its automatic setting off.
            if (settings.ContainsKey(header + ":AUTO")) settings[header + ":AUTO"] = "OFF";
            // Start/stop and centre/span describe one range.
            if ((header == Start || header == Stop) && settings.ContainsKey(Start) && settings.ContainsKey(Stop))
            {
                this[Center] = (this[Start] + this[Stop]) / 2;
                this[Span] = this[Stop] - this[Start];
            }
            else if ((header == Center || header == Span) && settings.ContainsKey(Center) && settings.ContainsKey(Span))
            {
                this[Start] = this[Center] - this[Span] / 2;
                this[Stop] = this[Center] + this[Span] / 2;
            }
        }

        private static double Value(string argument)
        {
            Match m = Number.Match(argument.Trim());
            if (!m.Success) throw new FormatException("Not a number: " + argument);
            double value = double.Parse(m.Groups[1].Value, NumberStyles.Float, Inv);
            return m.Groups[2].Success ? value * Units[m.Groups[2].Value.ToUpperInvariant()] : value;
        }

        private double FreqOf(int index)
        {
            int points = trace.Length;
            return points < 2 ? this[Start] : this[Start] + (this[Stop] - this[Start]) * index / (points - 1);
        }

        private double[] Trace()
        {
            if (trace == null) Sweep();
            return trace;
        }

        /// <summary>One sweep: noise 60 to 70 dB under the reference, and the signal shaped by the RBW.</summary>
        private void Sweep()
        {
            int points = Math.Max(1, (int)this[":SWE:POIN"]);
            double reference = this[":DISP:WIND:TRAC:Y:RLEV"];
            double rbw = Math.Max(1, this[":BAND"]);
            trace = new double[points];
            for (int i = 0; i < points; i++)
            {
                double x = (FreqOf(i) - SignalHz) / rbw;
                double signal = SignalDbm - 3 * x * x;
                double noise = reference - 70 + 10 * random.NextDouble();
                trace[i] = Math.Round(Math.Max(signal, noise), 2);
            }
        }

        /// <summary>Indexes of the local maxima of the trace, highest first.</summary>
        private IEnumerable<int> Peaks()
        {
            double[] t = Trace();
            return Enumerable.Range(0, t.Length)
                .Where(i => (i == 0 || t[i - 1] <= t[i]) && (i == t.Length - 1 || t[i + 1] <= t[i]))
                .OrderByDescending(i => t[i]);
        }
    }
}
