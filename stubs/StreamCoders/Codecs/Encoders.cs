// Stand-in for the StreamCoders media SDK, which cannot be had here: the encoders that
// 009_ZenreNoAudioMediaSuite calls. Speech codecs hand on to NAudio.Core (G.711, G.722) and
// Concentus (Opus); no served package encodes MPEG audio or AAC, so those encoders fail in Init.
// It is not the SDK's code.
using System;
using System.Collections.Generic;
using StreamCoders.Network;

namespace StreamCoders.Encoder
{
    /// <summary>
    /// Encodes 16-bit mono PCM into RTP packets of PacketDuration milliseconds each. Set the
    /// properties and the codec, then Init.
    /// </summary>
    public class SpeechEncoder : IDisposable
    {
        private SpeechCodecs? _codecChoice;
        private SpeechCodec _codec;
        private readonly List<short> _pending = new List<short>();
        private int _samplesPerPacket;
        private ushort _sequenceNumber;
        private uint _timestamp;
        private uint _ssrc;
        private bool _first;

        public int InputBitsPerSample { get; set; } = 16;
        public int InputChannels { get; set; } = 1;
        public int InputSampleRate { get; set; } = 8000;
        /// <summary>Bits per second asked of the codec (G.722: 48000, 56000 or 64000; Opus: any it takes).</summary>
        public int OutputBitrate { get; set; }
        public int PayloadType { get; set; }
        /// <summary>Milliseconds of audio per packet.</summary>
        public int PacketDuration { get; set; } = 20;
        /// <summary>The most bytes one EncodeToFrame call takes.</summary>
        public int MaximumInputDataLength { get; set; } = 8000;

        public void SetCodec(SpeechCodecs codec)
        {
            _codecChoice = codec;
        }

        /// <summary>
        /// False when no codec is set, the input is not 16-bit mono, the codec does not take this
        /// sample rate or packet duration, or the codec has no implementation here (Speex, GSM,
        /// iLBC, DVI4).
        /// </summary>
        public bool Init()
        {
            _codec = null;
            if (_codecChoice == null || InputBitsPerSample != 16 || InputChannels != 1)
                return false;
            SpeechCodec codec = SpeechCodec.Create(_codecChoice.Value, InputSampleRate, OutputBitrate, true);
            if (codec == null || !codec.AcceptsPacketDuration(PacketDuration) || InputSampleRate * PacketDuration % 1000 != 0)
                return false;
            var random = new Random();
            _sequenceNumber = (ushort)random.Next(65536);
            _timestamp = (uint)random.Next();
            _ssrc = (uint)random.Next() ^ (uint)random.Next(2) << 31;
            _samplesPerPacket = InputSampleRate * PacketDuration / 1000;
            _pending.Clear();
            _first = true;
            _codec = codec;
            return true;
        }

        /// <summary>
        /// Adds 16-bit little-endian PCM to what is waiting and encodes every whole packet's worth:
        /// a frame with one packet per PacketDuration, or null while less than one packet waits.
        /// </summary>
        public RTPFrame EncodeToFrame(byte[] pcm)
        {
            if (_codec == null)
                throw new InvalidOperationException("The encoder has not been initialised");
            if (pcm.Length > MaximumInputDataLength)
                throw new ArgumentException(string.Format("{0} bytes given, at most {1} taken", pcm.Length, MaximumInputDataLength), "pcm");
            for (int i = 0; i + 1 < pcm.Length; i += 2)
                _pending.Add((short)(pcm[i] | pcm[i + 1] << 8));

            RTPFrame frame = null;
            while (_pending.Count >= _samplesPerPacket)
            {
                short[] samples = _pending.GetRange(0, _samplesPerPacket).ToArray();
                _pending.RemoveRange(0, _samplesPerPacket);
                var packet = new RTPPacket
                {
                    PayloadType = PayloadType,
                    SequenceNumber = _sequenceNumber++,
                    Timestamp = _timestamp,
                    SSRC = _ssrc,
                    Marker = _first, // the first packet starts a talkspurt (RFC 3551 4.1)
                    DataPointer = _codec.Encode(samples),
                };
                _first = false;
                _timestamp += (uint)((long)_samplesPerPacket * _codec.ClockRate / _codec.SampleRate);
                if (frame == null)
                    frame = new RTPFrame();
                frame.AddPacket(packet);
            }
            return frame;
        }

        public void Dispose()
        {
            _codec = null;
            _pending.Clear();
        }
    }

    /// <summary>Encoded audio and how long it lasts.</summary>
    public class EncodedAudio
    {
        public byte[] Buffer { get; set; }
        /// <summary>Duration of the encoded audio, in seconds.</summary>
        public double EndTime { get; set; }
    }

    public enum BitrateModes { CBR }

    public enum StereoModes { Mono, JointStereo }

    /// <summary>MPEG audio encoder. No served package encodes MPEG audio, so Init fails.</summary>
    public class MP3Encoder : IDisposable
    {
        public bool AdvancedNoiseShaping { get; set; }
        public BitrateModes BitrateMode { get; set; }
        public int InputBitsPerSample { get; set; }
        public int InputChannels { get; set; }
        public int InputSampleFrequency { get; set; }
        public int Layer { get; set; }
        public bool LowPassFilter { get; set; }
        public bool MPEG1Upsample { get; set; }
        public int OutputBitrate { get; set; }
        public StereoModes StereoMode { get; set; }

        public bool Init()
        {
            return false;
        }

        public EncodedAudio Encode(byte[] pcm, bool flush)
        {
            throw new InvalidOperationException("The encoder has not been initialised");
        }

        public void Dispose()
        {
        }
    }

    public enum AACFormats { ADTS, RAW }

    public enum AACProfiles { LOW }

    /// <summary>AAC encoder. No served package encodes AAC, so Init fails and there is no ConfigParameter.</summary>
    public class AACEncoder : IDisposable
    {
        public int InputBitsPerSample { get; set; }
        public int InputChannels { get; set; }
        public int InputSampleFrequency { get; set; }
        public int MaxPacketSize { get; set; }
        public int OutputBitrate { get; set; }
        public AACFormats OutputFormat { get; set; }
        public AACProfiles Profile { get; set; }
        public bool SBR { get; set; }
        /// <summary>The AudioSpecificConfig in hex once Init has succeeded; null before.</summary>
        public string ConfigParameter { get; private set; }

        public bool Init()
        {
            return false;
        }

        public EncodedAudio Encode(byte[] pcm, bool flush)
        {
            throw new InvalidOperationException("The encoder has not been initialised");
        }

        public void Dispose()
        {
        }
    }
}
