// Stand-in for the BlueWave.Interop.Asio library (ASIO sound-card drivers), which cannot be had
// here: the members that 009_ZenreNoAudioMediaSuite calls. No ASIO driver is installed on this
// machine, so InstalledDrivers is empty and no driver can be selected; 009's callers handle that.
// It is not the library's code.
using System;

namespace BlueWave.Interop.Asio
{
    /// <summary>An ASIO driver as the system lists it.</summary>
    public class InstalledDriver
    {
        internal InstalledDriver(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    /// <summary>Buffer sizes a driver allows, in samples.</summary>
    public class BufferSize
    {
        public int MinSize { get; internal set; }
        public int MaxSize { get; internal set; }
        public int PreferredSize { get; internal set; }
        public int Granularity { get; internal set; }
    }

    /// <summary>One input or output channel of a driver and its current buffer half.</summary>
    public class Channel
    {
        public string Name { get; internal set; }
        /// <summary>The ASIO sample type code (16 for Int16LSB, 17 for Int24LSB, 18 for Int32LSB, ...).</summary>
        public int SampleType { get; internal set; }
        /// <summary>Samples per buffer.</summary>
        public int BufferSize { get; internal set; }
        public short[] Buffer16 { get; internal set; }
        /// <summary>24-bit samples, one per Int32.</summary>
        public int[] Buffer24 { get; internal set; }
        public int[] Buffer32 { get; internal set; }
    }

    /// <summary>A loaded ASIO driver. None can be loaded here: no driver is installed.</summary>
    public class AsioDriver
    {
        private AsioDriver()
        {
            BufferSizex = new BufferSize();
            InputChannels = new Channel[0];
            OutputChannels = new Channel[0];
        }

        /// <summary>The drivers installed on this machine: none.</summary>
        public static InstalledDriver[] InstalledDrivers
        {
            get { return new InstalledDriver[0]; }
        }

        /// <summary>Loads a driver from InstalledDrivers; as there are none, any driver given is unknown.</summary>
        public static AsioDriver SelectDriver(InstalledDriver driver)
        {
            throw new ArgumentException(string.Format("ASIO driver '{0}' is not installed", driver == null ? null : driver.Name), "driver");
        }

        // Raised by a running driver; with none loaded there is nothing to raise them.
        public event EventHandler BufferUpdate { add { } remove { } }
        public event EventHandler LogError { add { } remove { } }

        public string DriverName { get; private set; }
        public int Version { get; private set; }
        public double SampleRate { get; private set; }
        public BufferSize BufferSizex { get; private set; }
        public Channel[] InputChannels { get; private set; }
        public Channel[] OutputChannels { get; private set; }
        public int NumberInputChannels { get { return InputChannels.Length; } }
        public int NumberOutputChannels { get { return OutputChannels.Length; } }
        public string ErrorLog { get; private set; }

        public void SetSampleRate(double rate)
        {
            SampleRate = rate;
        }

        public void CreateBuffers(int bufferSize)
        {
        }

        public void Start()
        {
        }

        public void Stop()
        {
        }

        public void ShowControlPanel()
        {
        }

        public void Release()
        {
        }
    }
}
