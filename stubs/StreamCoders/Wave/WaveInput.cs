// Stand-in for the StreamCoders media SDK, which cannot be had here: a sound-card input as
// 009_ZenreNoAudioMediaSuite (WaveIn.vb, Helper.vb) uses it. This machine has no sound card, so
// the devices are the fixed stand-ins of Devices.DeviceTable; an input captures at its real
// sample rate, in transfer buffers that fill with time, and delivers silence unless a test sets a
// signal for its device (SetTone, SetSource). It is not the SDK's code.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using StreamCoders.Devices;

namespace StreamCoders.Wave
{
    public class WaveInput : IDisposable
    {
        private static readonly Dictionary<string, Func<long, int, short>> Signals = new Dictionary<string, Func<long, int, short>>();

        private readonly object _lock = new object();
        private readonly Stopwatch _clock = new Stopwatch();
        private bool _initialised;
        private string _device;
        private long _framesBeforeRun; // frames captured in earlier runs (Start to Stop)
        private long _buffersTaken;    // buffers read, cleared or overwritten

        public WaveInput()
        {
            Channels = 1;
            BitsPerSample = 16;
            SampleRate = 48000;
            ChannelMask = AudioChannel.Channel1;
            TransferBufferCount = 8;
        }

        /// <summary>
        /// Test hook: the input device with this key (its name, or "name (n)" for the n-th device of
        /// a repeated name) captures a sine of this frequency and level (1.0 is full scale).
        /// </summary>
        public static void SetTone(string device, double frequency, double level)
        {
            lock (Signals)
                Signals[device] = (n, rate) => (short)Math.Round(level * short.MaxValue * Math.Sin(2 * Math.PI * frequency * n / rate));
        }

        /// <summary>
        /// Test hook: the input device with this key captures the 16-bit little-endian mono PCM read
        /// from the stream (at the device's sample rate), then silence. The stream is read as the
        /// input hands data out, so buffers lost to overrun take nothing from it. Null goes back to
        /// silence.
        /// </summary>
        public static void SetSource(string device, Stream pcm)
        {
            lock (Signals)
            {
                if (pcm == null)
                {
                    Signals.Remove(device);
                    return;
                }
                var sample = new byte[2];
                Signals[device] = (n, rate) =>
                {
                    lock (pcm)
                        return pcm.Read(sample, 0, 2) == 2 ? (short)(sample[0] | sample[1] << 8) : (short)0;
                };
            }
        }

        public List<AudioDeviceInfo> Devices
        {
            get { return new List<AudioDeviceInfo>(DeviceTable.Inputs); }
        }

        public int Channels { get; set; }
        public int BitsPerSample { get; set; }
        public int SampleRate { get; set; }
        /// <summary>The device channels wanted; the stand-in's signal is the same on every channel.</summary>
        public AudioChannel ChannelMask { get; set; }
        /// <summary>How many filled buffers are kept for reading; older ones are overwritten.</summary>
        public int TransferBufferCount { get; set; }
        /// <summary>Bytes per transfer buffer; 0 gives 10 ms.</summary>
        public int TransferBufferSize { get; set; }

        /// <summary>False unless the format is 16-bit PCM, mono or stereo, at a positive rate.</summary>
        public bool Init()
        {
            _initialised = BitsPerSample == 16 && Channels >= 1 && Channels <= 2 && SampleRate > 0;
            return _initialised;
        }

        /// <summary>Opens the device a name stands for (see Devices); false when there is none or Init has not succeeded.</summary>
        public bool OpenDevice(string name)
        {
            string key = DeviceTable.Resolve(DeviceTable.Inputs, name);
            if (!_initialised || key == null)
                return false;
            lock (_lock)
                _device = key;
            return true;
        }

        public void CloseDevice()
        {
            Stop();
            lock (_lock)
                _device = null;
        }

        /// <summary>Starts capturing, on the default device if none was opened.</summary>
        public void Start()
        {
            lock (_lock)
            {
                if (_device == null)
                    _device = DeviceTable.Resolve(DeviceTable.Inputs, null);
                _clock.Start();
            }
        }

        public void Stop()
        {
            lock (_lock)
            {
                if (!_clock.IsRunning)
                    return;
                _framesBeforeRun = CapturedFrames();
                _clock.Reset();
            }
        }

        /// <summary>Drops every filled buffer not yet read.</summary>
        public void ClearBuffers()
        {
            lock (_lock)
                _buffersTaken = CapturedFrames() / FramesPerBuffer;
        }

        public bool SamplesAvailable
        {
            get { lock (_lock) return BuffersAvailable() > 0; }
        }

        public int BytesAvailable
        {
            get { lock (_lock) return (int)BuffersAvailable() * FramesPerBuffer * FrameSize; }
        }

        /// <summary>Waits until a filled buffer can be read or the time is up; true when one can be.</summary>
        public bool WaitSamplesAvailable(int milliseconds)
        {
            var waited = Stopwatch.StartNew();
            while (true)
            {
                double sleep;
                lock (_lock)
                {
                    if (BuffersAvailable() > 0)
                        return true;
                    double left = milliseconds - waited.Elapsed.TotalMilliseconds;
                    if (left <= 0)
                        return false;
                    sleep = left;
                    if (_clock.IsRunning)
                    {
                        long nextFrame = (CapturedFrames() / FramesPerBuffer + 1) * FramesPerBuffer;
                        sleep = Math.Min(left, (nextFrame - _framesBeforeRun) * 1000.0 / SampleRate - _clock.Elapsed.TotalMilliseconds);
                    }
                }
                Thread.Sleep(Math.Max(1, (int)Math.Ceiling(sleep)));
            }
        }

        /// <summary>Every filled buffer not yet read, in one array (16-bit little-endian, channels interleaved); null when none is.</summary>
        public byte[] GetAllData()
        {
            Func<long, int, short> signal;
            long firstFrame, frames;
            lock (_lock)
            {
                long buffers = BuffersAvailable();
                if (buffers == 0)
                    return null;
                firstFrame = _buffersTaken * FramesPerBuffer;
                frames = buffers * FramesPerBuffer;
                _buffersTaken += buffers;
                lock (Signals)
                    Signals.TryGetValue(_device ?? "", out signal);
            }
            var data = new byte[frames * FrameSize];
            if (signal != null)
            {
                for (long f = 0, i = 0; f < frames; f++)
                {
                    short sample = signal(firstFrame + f, SampleRate);
                    for (int c = 0; c < Channels; c++, i += 2)
                    {
                        data[i] = (byte)sample;
                        data[i + 1] = (byte)(sample >> 8);
                    }
                }
            }
            return data;
        }

        public void Dispose()
        {
            CloseDevice();
        }

        private int FrameSize
        {
            get { return Channels * BitsPerSample / 8; }
        }

        private int FramesPerBuffer
        {
            get { return Math.Max(1, TransferBufferSize > 0 ? TransferBufferSize / FrameSize : SampleRate / 100); }
        }

        private long CapturedFrames()
        {
            return _framesBeforeRun + (long)(_clock.Elapsed.TotalSeconds * SampleRate);
        }

        /// <summary>Filled buffers not yet read; beyond TransferBufferCount the oldest are lost.</summary>
        private long BuffersAvailable()
        {
            long filled = CapturedFrames() / FramesPerBuffer;
            if (filled - _buffersTaken > Math.Max(1, TransferBufferCount))
                _buffersTaken = filled - Math.Max(1, TransferBufferCount);
            return filled - _buffersTaken;
        }
    }
}
