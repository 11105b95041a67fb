// Stand-in for the StreamCoders media SDK, which cannot be had here: the speech codecs behind
// Encoder.SpeechEncoder and Decoder.SpeechDecoder, handing G.711 and G.722 on to NAudio.Core and
// Opus on to Concentus. It is not the SDK's code.
using System;
using Concentus;
using Concentus.Enums;
using NAudio.Codecs;

namespace StreamCoders
{
    /// <summary>One direction (encoding or decoding) of one speech codec on 16-bit mono PCM.</summary>
    internal abstract class SpeechCodec
    {
        private static readonly int[] OpusRates = { 8000, 12000, 16000, 24000, 48000 };

        /// <summary>Sample rate of the PCM side.</summary>
        public int SampleRate { get; protected set; }

        /// <summary>RTP timestamp ticks per second (RFC 3551, RFC 7587).</summary>
        public int ClockRate { get; protected set; }

        public abstract byte[] Encode(short[] pcm);

        public abstract short[] Decode(byte[] payload);

        /// <summary>Whether a packet of this many milliseconds can be encoded.</summary>
        public virtual bool AcceptsPacketDuration(int milliseconds)
        {
            return milliseconds > 0;
        }

        /// <summary>
        /// The codec at the given PCM rate (0 for the codec's own), or null when it is not to be had
        /// at that rate: Speex, GSM, iLBC and DVI4 have no served implementation.
        /// </summary>
        public static SpeechCodec Create(SpeechCodecs codec, int sampleRate, int bitrate, bool forEncoding)
        {
            switch (codec)
            {
                case SpeechCodecs.G711Alaw:
                case SpeechCodecs.G711Mulaw:
                    return sampleRate == 0 || sampleRate == 8000 ? new G711(codec == SpeechCodecs.G711Alaw) : null;
                case SpeechCodecs.G722:
                    return sampleRate == 0 || sampleRate == 16000 ? new G722(bitrate) : null;
                case SpeechCodecs.Opus:
                    if (sampleRate == 0)
                        sampleRate = 48000;
                    return Array.IndexOf(OpusRates, sampleRate) >= 0 ? new Opus(sampleRate, bitrate, forEncoding) : null;
                default:
                    return null;
            }
        }

        private sealed class G711 : SpeechCodec
        {
            private readonly bool _aLaw;

            public G711(bool aLaw)
            {
                _aLaw = aLaw;
                SampleRate = ClockRate = 8000;
            }

            public override byte[] Encode(short[] pcm)
            {
                var payload = new byte[pcm.Length];
                for (int i = 0; i < pcm.Length; i++)
                    payload[i] = _aLaw ? ALawEncoder.LinearToALawSample(pcm[i]) : MuLawEncoder.LinearToMuLawSample(pcm[i]);
                return payload;
            }

            public override short[] Decode(byte[] payload)
            {
                var pcm = new short[payload.Length];
                for (int i = 0; i < payload.Length; i++)
                    pcm[i] = _aLaw ? ALawDecoder.ALawToLinearSample(payload[i]) : MuLawDecoder.MuLawToLinearSample(payload[i]);
                return pcm;
            }
        }

        /// <summary>G.722 at 64, 56 or 48 kbit/s (64 for any other bitrate); 16 kHz audio on an 8 kHz RTP clock.</summary>
        private sealed class G722 : SpeechCodec
        {
            private readonly G722Codec _codec = new G722Codec();
            private readonly G722CodecState _state;

            public G722(int bitrate)
            {
                _state = new G722CodecState(bitrate == 48000 || bitrate == 56000 ? bitrate : 64000, G722Flags.None);
                SampleRate = 16000;
                ClockRate = 8000;
            }

            public override byte[] Encode(short[] pcm)
            {
                var payload = new byte[pcm.Length / 2 + 1];
                int length = _codec.Encode(_state, payload, pcm, pcm.Length);
                Array.Resize(ref payload, length);
                return payload;
            }

            public override short[] Decode(byte[] payload)
            {
                var pcm = new short[payload.Length * 3 + 2];
                int count = _codec.Decode(_state, pcm, payload, payload.Length);
                Array.Resize(ref pcm, count);
                return pcm;
            }
        }

        /// <summary>Opus (Concentus, managed code) in VoIP mode, mono; the RTP clock is always 48 kHz.</summary>
        private sealed class Opus : SpeechCodec
        {
            private readonly IOpusEncoder _encoder;
            private readonly IOpusDecoder _decoder;

            public Opus(int sampleRate, int bitrate, bool forEncoding)
            {
                SampleRate = sampleRate;
                ClockRate = 48000;
                OpusCodecFactory.AttemptToUseNativeLibrary = false;
                if (forEncoding)
                {
                    _encoder = OpusCodecFactory.CreateEncoder(sampleRate, 1, OpusApplication.OPUS_APPLICATION_VOIP, null);
                    if (bitrate > 0)
                        _encoder.Bitrate = bitrate;
                }
                else
                {
                    _decoder = OpusCodecFactory.CreateDecoder(sampleRate, 1, null);
                }
            }

            public override bool AcceptsPacketDuration(int milliseconds)
            {
                return milliseconds == 5 || milliseconds == 10 || milliseconds == 20 || milliseconds == 40 || milliseconds == 60;
            }

            public override byte[] Encode(short[] pcm)
            {
                var payload = new byte[1275]; // the largest Opus frame
                int length = _encoder.Encode(pcm, pcm.Length, payload, payload.Length);
                Array.Resize(ref payload, length);
                return payload;
            }

            public override short[] Decode(byte[] payload)
            {
                var pcm = new short[SampleRate * 120 / 1000]; // the longest Opus packet, 120 ms
                int count = _decoder.Decode(payload, pcm, pcm.Length, false);
                Array.Resize(ref pcm, count);
                return pcm;
            }
        }
    }
}
