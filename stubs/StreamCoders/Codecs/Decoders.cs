// Stand-in for the StreamCoders media SDK, which cannot be had here: the decoders that
// 009_ZenreNoAudioMediaSuite calls. Speech codecs hand on to NAudio.Core (G.711, G.722) and
// Concentus (Opus), MPEG audio to NLayer; no served package decodes AAC, so that decoder fails in
// Init. It is not the SDK's code.
using System;
using System.IO;
using NLayer;

namespace StreamCoders.Decoder
{
    /// <summary>Decodes speech codec payloads into 16-bit mono PCM. Set the codec, then Init.</summary>
    public class SpeechDecoder : IDisposable
    {
        private SpeechCodecs? _codecChoice;
        private SpeechCodec _codec;

        public void SetCodec(SpeechCodecs codec)
        {
            _codecChoice = codec;
        }

        /// <summary>Bits per second of the stream (G.722: 48000, 56000 or 64000; 64000 otherwise).</summary>
        public int Bitrate { get; set; }

        /// <summary>
        /// Sample rate of the decoded audio. Left at 0 it is the codec's own (G.711 8 kHz, G.722
        /// 16 kHz, Opus 48 kHz) and Init fills it in; Opus also decodes to 8, 12, 16 or 24 kHz.
        /// </summary>
        public int SampleRate { get; set; }

        /// <summary>False when no codec is set, the codec does not give SampleRate, or it has no implementation here.</summary>
        public bool Init()
        {
            _codec = _codecChoice == null ? null : SpeechCodec.Create(_codecChoice.Value, SampleRate, Bitrate, false);
            if (_codec == null)
                return false;
            SampleRate = _codec.SampleRate;
            return true;
        }

        /// <summary>One packet's payload in, 16-bit little-endian PCM out.</summary>
        public byte[] Decode(byte[] payload)
        {
            if (_codec == null)
                throw new InvalidOperationException("The decoder has not been initialised");
            short[] pcm = _codec.Decode(payload);
            var bytes = new byte[pcm.Length * 2];
            Buffer.BlockCopy(pcm, 0, bytes, 0, bytes.Length);
            return bytes;
        }

        public void Dispose()
        {
            _codec = null;
        }
    }

    /// <summary>
    /// Decodes MPEG-1/2/2.5 audio layers I, II and III (NLayer) into 16-bit PCM, stereo or mixed
    /// down to mono as Channels says, at the stream's own sample rate.
    /// </summary>
    public class MP3Decoder : IDisposable
    {
        private MpegFrameDecoder _decoder;

        public int BitsPerSample { get; set; } = 16;
        public int Channels { get; set; } = 2;
        public int SampleRate { get; set; }

        public bool Init()
        {
            if (BitsPerSample != 16 || Channels < 1 || Channels > 2)
                return false;
            _decoder = new MpegFrameDecoder();
            if (Channels == 1)
                _decoder.StereoMode = StereoMode.DownmixToMono;
            return true;
        }

        /// <summary>Decodes the whole MPEG audio frames in data; null when there are none.</summary>
        public byte[] Decode(byte[] data)
        {
            if (_decoder == null)
                throw new InvalidOperationException("The decoder has not been initialised");
            var pcm = new MemoryStream();
            var samples = new float[1152 * 2];
            MpegAudioFrame frame;
            for (int offset = 0; (frame = MpegAudioFrame.Read(data, offset)) != null; offset += frame.FrameLength)
            {
                int count = _decoder.DecodeFrame(frame, samples, 0);
                for (int i = 0; i < count; i++)
                {
                    short s = (short)Math.Max(short.MinValue, Math.Min(short.MaxValue, Math.Round(samples[i] * 32767)));
                    pcm.WriteByte((byte)s);
                    pcm.WriteByte((byte)(s >> 8));
                }
            }
            return pcm.Length > 0 ? pcm.ToArray() : null;
        }

        public void Dispose()
        {
            _decoder = null;
        }
    }

    /// <summary>One MPEG audio frame in a byte array, as NLayer's frame decoder reads it (ISO 11172-3 header).</summary>
    internal sealed class MpegAudioFrame : IMpegFrame
    {
        private static readonly int[][] BitRates =
        {
            new[] { 0, 32, 64, 96, 128, 160, 192, 224, 256, 288, 320, 352, 384, 416, 448 }, // MPEG-1 layer I
            new[] { 0, 32, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 384 },    // MPEG-1 layer II
            new[] { 0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320 },     // MPEG-1 layer III
            new[] { 0, 32, 48, 56, 64, 80, 96, 112, 128, 144, 160, 176, 192, 224, 256 },    // MPEG-2/2.5 layer I
            new[] { 0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160 },         // MPEG-2/2.5 layers II, III
        };
        private static readonly int[] SampleRates = { 44100, 48000, 32000 };

        private readonly byte[] _data;
        private readonly int _start;
        private int _bit;

        private MpegAudioFrame(byte[] data, int start)
        {
            _data = data;
            _start = start;
        }

        /// <summary>The frame starting at offset, or null when no whole, valid frame starts there.</summary>
        public static MpegAudioFrame Read(byte[] data, int offset)
        {
            if (offset + 4 > data.Length || data[offset] != 0xFF || (data[offset + 1] & 0xE0) != 0xE0)
                return null;
            int version = data[offset + 1] >> 3 & 3, layer = data[offset + 1] >> 1 & 3;
            int bitRateIndex = data[offset + 2] >> 4, sampleRateIndex = data[offset + 2] >> 2 & 3;
            if (version == 1 || layer == 0 || bitRateIndex == 0 || bitRateIndex == 15 || sampleRateIndex == 3)
                return null; // reserved values, or free format
            var frame = new MpegAudioFrame(data, offset)
            {
                Version = version == 3 ? MpegVersion.Version1 : version == 2 ? MpegVersion.Version2 : MpegVersion.Version25,
                Layer = (MpegLayer)(4 - layer),
                HasCrc = (data[offset + 1] & 1) == 0,
                BitRateIndex = bitRateIndex,
                SampleRateIndex = sampleRateIndex,
                ChannelMode = (MpegChannelMode)(data[offset + 3] >> 6),
                ChannelModeExtension = data[offset + 3] >> 4 & 3,
                IsCopyrighted = (data[offset + 3] & 8) != 0,
            };
            bool mpeg1 = frame.Version == MpegVersion.Version1;
            int table = mpeg1 ? (int)frame.Layer - 1 : frame.Layer == MpegLayer.LayerI ? 3 : 4;
            frame.BitRate = BitRates[table][bitRateIndex] * 1000;
            frame.SampleRate = SampleRates[sampleRateIndex] / (mpeg1 ? 1 : version == 2 ? 2 : 4);
            int padding = data[offset + 2] >> 1 & 1;
            if (frame.Layer == MpegLayer.LayerI)
            {
                frame.SampleCount = 384;
                frame.FrameLength = (12 * frame.BitRate / frame.SampleRate + padding) * 4;
            }
            else
            {
                frame.SampleCount = frame.Layer == MpegLayer.LayerIII && !mpeg1 ? 576 : 1152;
                frame.FrameLength = frame.SampleCount / 8 * frame.BitRate / frame.SampleRate + padding;
            }
            if (offset + frame.FrameLength > data.Length)
                return null;
            frame.Reset();
            return frame;
        }

        public int SampleRate { get; private set; }
        public int SampleRateIndex { get; private set; }
        public int FrameLength { get; private set; }
        public int BitRate { get; private set; }
        public MpegVersion Version { get; private set; }
        public MpegLayer Layer { get; private set; }
        public MpegChannelMode ChannelMode { get; private set; }
        public int ChannelModeExtension { get; private set; }
        public int SampleCount { get; private set; }
        public int BitRateIndex { get; private set; }
        public bool IsCopyrighted { get; private set; }
        public bool HasCrc { get; private set; }
        public bool IsCorrupted { get { return false; } }

        /// <summary>Back to the first bit after the header and the CRC.</summary>
        public void Reset()
        {
            _bit = (HasCrc ? 6 : 4) * 8;
        }

        /// <summary>The next bitCount bits, most significant first; -1 past the end of the frame.</summary>
        public int ReadBits(int bitCount)
        {
            if (_bit + bitCount > FrameLength * 8)
                return -1;
            int value = 0;
            for (int i = 0; i < bitCount; i++, _bit++)
                value = value << 1 | (_data[_start + (_bit >> 3)] >> (7 - (_bit & 7)) & 1);
            return value;
        }
    }

    public enum StreamSources { RAW_PACKETS }

    public class SBRTool
    {
        public bool Enabled { get; set; }
        public int Priority { get; set; }
    }

    public class PSTool
    {
        public bool Enabled { get; set; }
    }

    public class AACDecoderTools
    {
        public SBRTool SBR { get; } = new SBRTool();
        public PSTool PS { get; } = new PSTool();
    }

    /// <summary>AAC decoder. No served package decodes AAC, so Init fails.</summary>
    public class AACDecoder : IDisposable
    {
        public int BitsPerSample { get; set; }
        public int Channels { get; set; }
        public int SampleRate { get; set; }
        public StreamSources AudioSource { get; set; }
        public AACDecoderTools Tools { get; } = new AACDecoderTools();

        public bool Init(string config)
        {
            return false;
        }

        public byte[] DecodeAU(byte[] accessUnit)
        {
            throw new InvalidOperationException("The decoder has not been initialised");
        }

        public void Dispose()
        {
        }
    }
}
