// Stand-in for the StreamCoders media SDK, which cannot be had here: a DTMF tone generator and
// a DTMF detector (Goertzel filters) on 16-bit PCM, as 009_ZenreNoAudioMediaSuite (DeviceStream.vb,
// DTMFReceiveStream.vb) calls them. It is not the SDK's code.
using System;
using System.Text;

namespace StreamCoders.Signals
{
    internal static class DtmfKeys
    {
        public static readonly double[] Rows = { 697, 770, 852, 941 };
        public static readonly double[] Columns = { 1209, 1336, 1477, 1633 };
        /// <summary>The keypad, row by row: the key at row r, column c is Keys[4 * r + c].</summary>
        public const string Keys = "123A456B789C*0#D";
        /// <summary>The keys in RFC 4733 event order (0-9, *, #, A-D).</summary>
        public const string Events = "0123456789*#ABCD";
    }

    /// <summary>Makes DTMF tones: the two sines of a key, at SampleFrequency.</summary>
    public class DTMFGenerator : IDisposable
    {
        public int SampleFrequency { get; set; } = 8000;

        /// <summary>False when SampleFrequency cannot carry the highest DTMF tone (1633 Hz).</summary>
        public bool Init()
        {
            return SampleFrequency > 2 * 1633;
        }

        /// <summary>
        /// One key's tone as 16-bit little-endian mono PCM. tone is the key as an RFC 4733 event
        /// number (0-9, 10 for '*', 11 for '#', 12-15 for A-D) or as its character code ('0'-'9',
        /// '*', '#', 'A'-'D'); duration is in milliseconds; volume is the attenuation in dB below
        /// full scale of the two tones together (RFC 4733 gives 0-63).
        /// </summary>
        public byte[] Generate(sbyte tone, uint duration, uint volume)
        {
            char key = tone >= 0 && tone < 16 ? DtmfKeys.Events[tone] : (char)tone;
            int index = DtmfKeys.Keys.IndexOf(char.ToUpperInvariant(key));
            if (tone < 0 || index < 0)
                throw new ArgumentOutOfRangeException("tone", tone, "Not a DTMF key");
            double row = DtmfKeys.Rows[index / 4], column = DtmfKeys.Columns[index % 4];
            double amplitude = short.MaxValue * Math.Pow(10, -volume / 20.0) / 2;
            int samples = (int)((long)SampleFrequency * duration / 1000);
            var pcm = new byte[samples * 2];
            for (int n = 0; n < samples; n++)
            {
                double t = (double)n / SampleFrequency;
                var s = (short)Math.Round(amplitude * (Math.Sin(2 * Math.PI * row * t) + Math.Sin(2 * Math.PI * column * t)));
                pcm[2 * n] = (byte)s;
                pcm[2 * n + 1] = (byte)(s >> 8);
            }
            return pcm;
        }

        public void Dispose()
        {
        }
    }

    /// <summary>
    /// Finds DTMF keys in a stream of 16-bit PCM given in pieces of any length. The stream is cut
    /// into blocks of about 25.6 ms (205 samples at 8 kHz); a key counts when one row tone and one
    /// column tone carry most of a block's energy, and is reported once when it has held for two
    /// blocks in a row. A block without a key ends it, so the same key can come again.
    /// </summary>
    public class DTMFDetector : IDisposable
    {
        private double[] _rowCoefficients, _columnCoefficients;
        private double[] _block;
        private int _filled;
        private char _lastBlockKey, _reportedKey;

        public int SampleFrequency { get; set; } = 8000;

        /// <summary>False when SampleFrequency cannot carry the highest DTMF tone (1633 Hz).</summary>
        public bool Init()
        {
            if (SampleFrequency <= 2 * 1633)
                return false;
            _block = new double[(int)Math.Round(205.0 * SampleFrequency / 8000)];
            _rowCoefficients = Array.ConvertAll(DtmfKeys.Rows, f => 2 * Math.Cos(2 * Math.PI * f / SampleFrequency));
            _columnCoefficients = Array.ConvertAll(DtmfKeys.Columns, f => 2 * Math.Cos(2 * Math.PI * f / SampleFrequency));
            _filled = 0;
            _lastBlockKey = _reportedKey = '\0';
            return true;
        }

        /// <summary>The keys that started in this piece of audio (16-bit little-endian mono PCM), in order; "" when none did.</summary>
        public string Detect(byte[] pcm)
        {
            if (_block == null)
                throw new InvalidOperationException("The detector has not been initialised");
            var keys = new StringBuilder();
            for (int i = 0; i + 1 < pcm.Length; i += 2)
            {
                _block[_filled++] = (short)(pcm[i] | pcm[i + 1] << 8);
                if (_filled < _block.Length)
                    continue;
                _filled = 0;
                char key = KeyInBlock();
                if (key == '\0')
                    _reportedKey = '\0';
                else if (key == _lastBlockKey && key != _reportedKey)
                    keys.Append(_reportedKey = key);
                _lastBlockKey = key;
            }
            return keys.ToString();
        }

        public void Dispose()
        {
        }

        private char KeyInBlock()
        {
            double energy = 0;
            foreach (double x in _block)
                energy += x * x;
            if (energy / _block.Length < 100 * 100) // quieter than about -50 dB below full scale
                return '\0';
            // Share of the block's energy in each tone: a sine of amplitude A over N samples has
            // energy N*A*A/2, and its Goertzel power |X|^2 is (N*A/2)^2.
            double[] rows = Array.ConvertAll(_rowCoefficients, c => 2 * GoertzelPower(c) / _block.Length / energy);
            double[] columns = Array.ConvertAll(_columnCoefficients, c => 2 * GoertzelPower(c) / _block.Length / energy);
            int row = Strongest(rows), column = Strongest(columns);
            if (row < 0 || column < 0 || rows[row] + columns[column] < 0.7)
                return '\0';
            double twist = rows[row] / columns[column];
            if (twist > 6.3 || twist < 1 / 6.3) // the two tones more than 8 dB apart
                return '\0';
            return DtmfKeys.Keys[4 * row + column];
        }

        private double GoertzelPower(double coefficient)
        {
            double s1 = 0, s2 = 0;
            foreach (double x in _block)
            {
                double s = x + coefficient * s1 - s2;
                s2 = s1;
                s1 = s;
            }
            return s1 * s1 + s2 * s2 - coefficient * s1 * s2;
        }

        /// <summary>The strongest tone, if it stands 6 dB or more above the others of its group; else -1.</summary>
        private static int Strongest(double[] shares)
        {
            int best = 0;
            for (int i = 1; i < shares.Length; i++)
                if (shares[i] > shares[best])
                    best = i;
            for (int i = 0; i < shares.Length; i++)
                if (i != best && shares[i] * 4 > shares[best])
                    return -1;
            return best;
        }
    }
}
