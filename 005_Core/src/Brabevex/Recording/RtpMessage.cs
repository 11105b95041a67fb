/*
 * Converts RTP packets between byte arrays and objects: Serialize writes the 12-byte fixed header,
 * the contributing-source list and the payload in network byte order, and Deserialize reads the
 * same layout back into a new instance. The static Deserialize(byte[]) wraps the instance overload
 * for callers that hold a whole datagram. Header bit fields live in private fields and are packed
 * or unpacked only in these two methods.
 */
using System;
using System.Collections.Generic;

namespace Core.Brabevex.Recording
{
    public class RtpMessage
    {
        public bool IsComplete(byte[] data, int offset, int count)
        {
            return true;
        }

        public byte[] Serialize()
        {
            // The first byte packs version into bits 6–7, padding into bit 5 (32), extension into
            // bit 4 (16) and the contributing-source count into bits 0–3; the second byte packs
            // the marker into bit 7 (128) above a seven-bit payload type. Example: version 2, no
            // flags, one source gives 0x81.
            var buffer = new List<byte>(12 + Payload.Length)
            {
                (byte) (_csrcCount + (_version << 6) + (_hasExtension ? 16 : 0) + (_isPadded ? 32 : 0)),
                (byte) (PayloadType + (IsMarker ? 128 : 0))
            };

            // BitConverter returns the low byte first on little-endian hosts, so adding the bytes
            // in reverse index order writes them most significant first, as network order needs.
            var word = BitConverter.GetBytes(SequenceNumber);
            buffer.Add(word[1]);
            buffer.Add(word[0]);

            var data = BitConverter.GetBytes(TimeStamp);
            buffer.Add(data[3]);
            buffer.Add(data[2]);
            buffer.Add(data[1]);
            buffer.Add(data[0]);

            data = BitConverter.GetBytes(SynchronizationSource);
            buffer.Add(data[3]);
            buffer.Add(data[2]);
            buffer.Add(data[1]);
            buffer.Add(data[0]);

            // Only _csrcCount entries are written, so ContributingSources must hold at least that
            // many values.
            for (int i = 0; i < _csrcCount; i++)
            {
                data = BitConverter.GetBytes(ContributingSources[i]);
                buffer.Add(data[3]);
                buffer.Add(data[2]);
                buffer.Add(data[1]);
                buffer.Add(data[0]);
            }

            buffer.AddRange(Payload);

            return buffer.ToArray();
        }

        public int Deserialize(byte[] data, int offset, int count, out object message)
        {
            int overallLength = count;

            // The header must fit before any field is read: 12 bytes plus 4 per contributing
            // source. Example: a first byte of 0x82 declares two sources, so at least 20 bytes
            // must follow offset. When it does not fit, an empty message comes back instead of an
            // exception.
            if (data == null || offset < 0 || offset >= data.Length
                || data.Length - offset < 12 + 4 * (data[offset] & 0x0F))
            {
                message = new RtpMessage
                {
                    ContributingSources = new uint[0],
                    Payload = new byte[0]
                };
                return overallLength;
            }

            // Clamping to the array length keeps a count larger than the buffer from reading past
            // its end.
            int end = Math.Min(offset + count, data.Length);
            // The post-increment moves offset to the second byte, so the fields decoded from the
            // first byte use offset - 1.
            int csrcCount = data[offset++] & 0x0F;

            var newRTPMessage = new RtpMessage
            {
                _version = data[offset - 1] >> 6,
                _isPadded = Convert.ToBoolean((data[offset - 1] >> 5) & 0x01),
                _hasExtension = Convert.ToBoolean((data[offset - 1] >> 4) & 0x01),
                _csrcCount = csrcCount,
                IsMarker = Convert.ToBoolean(data[offset] >> 7)
            };
            newRTPMessage.PayloadType = data[offset++] & 0x7F;

            newRTPMessage.SequenceNumber = (UInt16) ((data[offset++] << 8) | data[offset++]);

            newRTPMessage.TimeStamp = (UInt32) ((data[offset++] << 24)
                                                | (data[offset++] << 16)
                                                | (data[offset++] << 8)
                                                | data[offset++]);

            newRTPMessage.SynchronizationSource = (UInt32) ((data[offset++] << 24)
                                                            | (data[offset++] << 16)
                                                            | (data[offset++] << 8)
                                                            | data[offset++]);

            newRTPMessage.ContributingSources = new uint[csrcCount];
            for (var i = 0; i < csrcCount; i++)
            {
                newRTPMessage.ContributingSources[i] = (uint) ((data[offset++] << 24)
                                                               | (data[offset++] << 16)
                                                               | (data[offset++] << 8)
                                                               | data[offset++]);
            }

            // Skips the 4-byte extension header and the 32-bit words its length field declares. The
            // result is clamped so Array.Copy never runs past the end.
            if (newRTPMessage._hasExtension)
            {
                if (offset + 4 <= end)
                    offset += 4 + 4 * ((data[offset + 2] << 8) | data[offset + 3]);
                offset = Math.Min(offset, end);
            }

            // The payload is every byte left up to end. Padding bytes, if the padding bit is set,
            // remain in Payload.
            newRTPMessage.Payload = new byte[Math.Max(0, end - offset)];
            Array.Copy(data, offset, newRTPMessage.Payload, 0, newRTPMessage.Payload.Length);

            message = newRTPMessage;

            return overallLength;
        }

        public override string ToString()
        {
            return $"{SequenceNumber}";
        }

        /// <summary>
        /// The shared StateRtpMessage only supplies a target for the instance overload, which
        /// builds and returns a fresh RtpMessage without touching its own fields.
        /// </summary>
        static public RtpMessage Deserialize(byte[] data)
        {
            object message;
            StateRtpMessage.Deserialize(data, 0, data.Length, out message);
            return (RtpMessage) message;
        }

        private int _version;
        private int _csrcCount;
        private bool _isPadded;
        private bool _hasExtension;
        
        #region PROPERTIES

        public int Version { get { return _version; } set { _version = value; } }

        public bool IsMarker { get; set; }

        public int PayloadType { get; set; }

        /// <summary>
        ///     This field identifies the position of the RTP packet in the sequence.
        /// </summary>
        public UInt16 SequenceNumber { get; set; }

        /// <summary>
        /// Neither Serialize nor Deserialize reads or sets this value.
        /// </summary>
        public ulong LongSequenceNumber { get; set; }


        /// <summary>
        ///     This 32-bit field is set to the sampling instant of the first octet
        /// of the packet
        /// </summary>
        public UInt32 TimeStamp { get; set; }

        /// <summary>
        ///     Identifies the sychonization source. RTP packets from the same
        ///  source share the same randomly allocated id so they can be grouped
        ///  (used for resequencing etc).
        /// </summary>
        public UInt32 SynchronizationSource { get; set; }

        public UInt32[] ContributingSources { get; set; }

        public byte[] Payload { get; set; }

       #endregion
        public RtpMessage()
        {
        }

       static private readonly RtpMessage StateRtpMessage = new RtpMessage();
    }
}
