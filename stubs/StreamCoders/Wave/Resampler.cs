// Stand-in for the StreamCoders media SDK, which cannot be had here: a sample-rate converter
// for 16-bit PCM as 009_ZenreNoAudioMediaSuite (LWMOHStream.vb) uses it, handing on to
// NAudio.Core's WdlResampler. It is not the SDK's code.
using System;
using NAudio.Dsp;

namespace StreamCoders.Wave
{
    public class Resampler : IDisposable
    {
        private WdlResampler _resampler;

        public class AudioFormat
        {
            public int SampleRate { get; set; }
            public int BitsPerSample { get; set; } = 16;
            public int Channels { get; set; } = 1;
        }

        public AudioFormat Input { get; } = new AudioFormat();
        public AudioFormat Output { get; } = new AudioFormat();

        /// <summary>False unless both sides are 16-bit with the same channel count and positive rates.</summary>
        public bool Init()
        {
            _resampler = null;
            if (Input.BitsPerSample != 16 || Output.BitsPerSample != 16 || Input.Channels != Output.Channels || Input.Channels < 1
                || Input.SampleRate <= 0 || Output.SampleRate <= 0)
                return false;
            _resampler = new WdlResampler();
            _resampler.SetMode(true, 2, false, 64, 32);
            _resampler.SetFilterParms(0.693f, 0.707f);
            _resampler.SetFeedMode(true); // calls give input; out comes what that input makes
            _resampler.SetRates(Input.SampleRate, Output.SampleRate);
            return true;
        }

        /// <summary>
        /// 16-bit little-endian PCM at the input rate in, at the output rate out. The converter keeps
        /// its state between calls, so a stream can go through it block by block.
        /// </summary>
        public byte[] Resample(byte[] pcm)
        {
            if (_resampler == null)
                throw new InvalidOperationException("The resampler has not been initialised");
            int channels = Input.Channels;
            int frames = pcm.Length / (2 * channels);
            float[] input;
            int inputOffset;
            _resampler.ResamplePrepare(frames, channels, out input, out inputOffset);
            for (int i = 0; i < frames * channels; i++)
                input[inputOffset + i] = (short)(pcm[2 * i] | pcm[2 * i + 1] << 8) / 32768f;
            int room = (int)((long)frames * Output.SampleRate / Input.SampleRate) + 16;
            var output = new float[room * channels];
            int made = _resampler.ResampleOut(output, 0, frames, room, channels);
            var result = new byte[made * channels * 2];
            for (int i = 0; i < made * channels; i++)
            {
                short s = (short)Math.Max(short.MinValue, Math.Min(short.MaxValue, Math.Round(output[i] * 32768)));
                result[2 * i] = (byte)s;
                result[2 * i + 1] = (byte)(s >> 8);
            }
            return result;
        }

        public void Dispose()
        {
            _resampler = null;
        }
    }
}
