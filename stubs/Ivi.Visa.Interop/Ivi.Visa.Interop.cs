// Stand-in for the VISA COM library Ivi.Visa.Interop, which no package registry serves.
// It holds only the members that 004_EmcScan's DriverBase calls. Behind them sits one simulated
// SCPI spectrum analyser (SimulatedAnalyzer.cs), a plain stand-in for the instrument: any resource
// string opens it, and nothing goes on a network.
using System;
using System.Globalization;
using System.Linq;
using System.Text;

namespace Ivi.Visa.Interop
{
    public enum AccessMode { NO_LOCK = 0, EXCLUSIVE_LOCK = 1, SHARED_LOCK = 2 }

    public enum BufferMask { IO_IN_BUF = 16, IO_OUT_BUF = 32 }

    public enum IEEEASCIIType { ASCIIType_Any = 0 }

    public enum IEEEBinaryType { BinaryType_R4 = 5 }

    /// <summary>An open session to an instrument.</summary>
    public interface IVisaSession
    {
        int Timeout { get; set; }
        short ReadSTB();
        byte[] Read(int count);
        void Clear();
        void Close();
    }

    /// <summary>Formatted reads and writes over a session.</summary>
    public interface IFormattedIO488
    {
        IVisaSession IO { get; set; }
        void WriteString(string data, bool flushAndEND);
        string ReadString();
        object ReadNumber(IEEEASCIIType type, bool flushToEND);
        object ReadIEEEBlock(IEEEBinaryType type, bool seekToBlock, bool flushToEND);
    }

    public class ResourceManager
    {
        public IVisaSession Open(string resourceName, AccessMode mode, int openTimeout, string optionString)
        {
            if (string.IsNullOrEmpty(resourceName)) throw new ArgumentException("No resource name.", "resourceName");
            return new SimulatedSession(resourceName);
        }
    }

    public class FormattedIO488 : IFormattedIO488
    {
        public IVisaSession IO { get; set; }
        public bool InstrumentBigEndian { get; set; }

        private SimulatedAnalyzer Device { get { return ((SimulatedSession)IO).Device; } }

        public void SetBufferSize(BufferMask mask, int size) { }

        public void WriteString(string data, bool flushAndEND)
        {
            Device.Write(data);
        }

        public string ReadString()
        {
            return Device.Read() + "\n";
        }

        public object ReadNumber(IEEEASCIIType type, bool flushToEND)
        {
            return double.Parse(Device.Read().Split(',')[0], CultureInfo.InvariantCulture);
        }

        public object ReadIEEEBlock(IEEEBinaryType type, bool seekToBlock, bool flushToEND)
        {
            return Device.Read().Split(',').Select(s => float.Parse(s, CultureInfo.InvariantCulture)).ToArray();
        }
    }

    internal class SimulatedSession : IVisaSession
    {
        public readonly SimulatedAnalyzer Device = new SimulatedAnalyzer();
        public readonly string ResourceName;

        public SimulatedSession(string resourceName) { ResourceName = resourceName; }

        public int Timeout { get; set; } = 2000;

        public short ReadSTB() { return Device.StatusByte; }

        public byte[] Read(int count)
        {
            byte[] reply = Encoding.ASCII.GetBytes(Device.Read());
            return reply.Take(count).ToArray();
        }

        public void Clear() { Device.Clear(); }

        public void Close() { }
    }
}
