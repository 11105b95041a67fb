// Stand-in for the StreamCoders media SDK, which cannot be had here: a sound-card output as
// 009_ZenreNoAudioMediaSuite (WaveOut.vb, Helper.vb) uses it. This machine has no sound card, so
// the devices are the fixed stand-ins of Devices.DeviceTable; an output plays what is queued at
// its real sample rate, and what it played can be read back per device (TakePlayed,
// PlayedBytes). It is not the SDK's code.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using StreamCoders.Devices;

namespace StreamCoders.Wave
{
    public class WaveOutput : IDisposable
    {
        private const int PlayedKept = 4 * 1024 * 1024; // bytes of played audio kept per device for TakePlayed

        private static readonly List<WaveOutput> Opened = new List<WaveOutput>();
        private static readonly Dictionary<string, MemoryStream> Played = new Dictionary<string, MemoryStream>();
        private static readonly Dictionary<string, long> PlayedTotals = new Dictionary<string, long>();

        private readonly object _lock = new object();
        private readonly Queue<byte[]> _queue = new Queue<byte[]>();
        private readonly Stopwatch _clock = Stopwatch.StartNew();
        private bool _initialised;
        private string _device;
        private int _headOffset;    // bytes of the first queued buffer already played
        private long _queuedBytes;
        private long _playedFrames; // since the last reset
        private bool _paused;
        private double _lastSeconds;
        private double _due;        // frames of playing time not yet taken from the queue

        public WaveOutput()
        {
            Channels = 2;
            BitsPerSample = 16;
            SampleRate = 48000;
            ChannelMask = AudioChannel.Channel1 | AudioChannel.Channel2;
        }

        /// <summary>
        /// Test hook: the bytes played on the output device with this key (its name, or "name (n)")
        /// since the last call, as they were queued; the last 4 MiB at most.
        /// </summary>
        public static byte[] TakePlayed(string device)
        {
            AdvanceAll(device);
            lock (Played)
            {
                MemoryStream played;
                if (!Played.TryGetValue(device, out played))
                    return new byte[0];
                Played.Remove(device);
                return played.ToArray();
            }
        }

        /// <summary>Test hook: how many bytes the output device with this key has played in all.</summary>
        public static long PlayedBytes(string device)
        {
            AdvanceAll(device);
            lock (Played)
            {
                long total;
                PlayedTotals.TryGetValue(device, out total);
                return total;
            }
        }

        public List<AudioDeviceInfo> Devices
        {
            get { return new List<AudioDeviceInfo>(DeviceTable.Outputs); }
        }

        public int Channels { get; set; }
        public int BitsPerSample { get; set; }
        public int SampleRate { get; set; }
        /// <summary>The device channels to play on; the stand-in keeps what is played per device, not per channel.</summary>
        public AudioChannel ChannelMask { get; set; }

        /// <summary>False unless the format is 16-bit PCM, mono or stereo, at a positive rate.</summary>
        public bool Init()
        {
            _initialised = BitsPerSample == 16 && Channels >= 1 && Channels <= 2 && SampleRate > 0;
            return _initialised;
        }

        /// <summary>Opens the device a name stands for (see Devices); false when there is none or Init has not succeeded.</summary>
        public bool OpenDevice(string name)
        {
            string key = DeviceTable.Resolve(DeviceTable.Outputs, name);
            if (!_initialised || key == null)
                return false;
            CloseDevice();
            lock (_lock)
                _device = key;
            lock (Opened)
                Opened.Add(this);
            return true;
        }

        public void CloseDevice()
        {
            ResetDevice();
            lock (Opened)
                Opened.Remove(this);
            lock (_lock)
                _device = null;
        }

        /// <summary>Queues 16-bit PCM to play after what is queued; plays on the default device if none was opened.</summary>
        public void Enqueue(byte[] pcm)
        {
            if (_device == null)
                OpenDevice(null);
            lock (_lock)
            {
                Advance();
                _queue.Enqueue((byte[])pcm.Clone());
                _queuedBytes += pcm.Length;
            }
        }

        /// <summary>Sample frames queued and not yet played.</summary>
        public uint QueuedSamples
        {
            get { lock (_lock) { Advance(); return (uint)(_queuedBytes / FrameSize); } }
        }

        /// <summary>Sample frames played since the device was opened or reset.</summary>
        public long CurrentSampleOffset
        {
            get { lock (_lock) { Advance(); return _playedFrames; } }
        }

        /// <summary>CurrentSampleOffset in seconds.</summary>
        public double CurrentTimeOffset
        {
            get { return (double)CurrentSampleOffset / SampleRate; }
        }

        public void Pause()
        {
            lock (_lock)
            {
                Advance();
                _paused = true;
            }
        }

        public void Resume()
        {
            lock (_lock)
            {
                Advance();
                _paused = false;
            }
        }

        /// <summary>Drops everything queued and sets the position back to 0; a pause stays.</summary>
        public void ResetDevice()
        {
            lock (_lock)
            {
                Advance();
                _queue.Clear();
                _queuedBytes = 0;
                _headOffset = 0;
                _playedFrames = 0;
                _due = 0;
            }
        }

        /// <summary>Releases played buffers; the stand-in releases them as they play, so there is nothing left to do.</summary>
        public void UnprepareBuffers()
        {
        }

        public void Dispose()
        {
            CloseDevice();
        }

        private int FrameSize
        {
            get { return Channels * BitsPerSample / 8; }
        }

        private static void AdvanceAll(string device)
        {
            WaveOutput[] outputs;
            lock (Opened)
                outputs = Opened.ToArray();
            foreach (WaveOutput output in outputs)
                lock (output._lock)
                    if (output._device == device)
                        output.Advance();
        }

        /// <summary>Plays (moves to the device's played audio) what the time since the last call lets through.</summary>
        private void Advance()
        {
            double now = _clock.Elapsed.TotalSeconds;
            double elapsed = now - _lastSeconds;
            _lastSeconds = now;
            if (_paused || _device == null)
                return;
            _due += elapsed * SampleRate;
            long frames = Math.Min((long)_due, _queuedBytes / FrameSize);
            _due = frames * FrameSize == _queuedBytes ? 0 : _due - frames; // time with nothing queued is not made up later
            if (frames == 0)
                return;
            _playedFrames += frames;
            long bytes = frames * FrameSize;
            _queuedBytes -= bytes;
            lock (Played)
            {
                MemoryStream played;
                if (!Played.TryGetValue(_device, out played))
                    Played[_device] = played = new MemoryStream();
                long total;
                PlayedTotals.TryGetValue(_device, out total);
                PlayedTotals[_device] = total + bytes;
                while (bytes > 0)
                {
                    byte[] head = _queue.Peek();
                    int take = (int)Math.Min(bytes, head.Length - _headOffset);
                    played.Write(head, _headOffset, take);
                    bytes -= take;
                    _headOffset += take;
                    if (_headOffset == head.Length)
                    {
                        _queue.Dequeue();
                        _headOffset = 0;
                    }
                }
                if (played.Length > PlayedKept)
                {
                    byte[] recent = played.ToArray();
                    played.SetLength(0);
                    played.Write(recent, recent.Length - PlayedKept / 2, PlayedKept / 2);
                }
            }
        }
    }
}
