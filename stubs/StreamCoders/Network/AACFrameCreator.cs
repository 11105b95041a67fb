// Stand-in for the StreamCoders media SDK, which cannot be had here: RTP packets of AAC access
// units in the AAC-hbr mode of RFC 3640, as 009_ZenreNoAudioMediaSuite's AACEncoder asks for
// them. It is not the SDK's code.
using System;
using StreamCoders.Encoder;

namespace StreamCoders.Network
{
    /// <summary>Puts each encoded AAC access unit in one RTP packet behind an RFC 3640 AU header section.</summary>
    public class AACFrameCreator
    {
        private ushort _sequenceNumber = (ushort)new Random().Next(65536);
        private uint _timestamp = (uint)new Random().Next();

        public uint SSRC { get; set; }

        /// <summary>RTP clock rate (ticks per second).</summary>
        public uint ClockResolution { get; set; }

        public uint PayloadType { get; set; }

        /// <summary>
        /// One packet: AU-headers-length (16 bits: one 16-bit AU header), the AU header (13-bit
        /// AU-size, 3-bit AU-Index 0) and the access unit, without the ADTS header if it has one.
        /// The timestamp moves on by the audio's duration (EndTime) at ClockResolution.
        /// </summary>
        public RTPFrame CreateAUFrame(EncodedAudio encoded)
        {
            byte[] au = encoded.Buffer;
            int start = 0;
            if (au.Length >= 7 && au[0] == 0xFF && (au[1] & 0xF6) == 0xF0)
                start = (au[1] & 0x01) == 0 ? 9 : 7; // ADTS header, with CRC when protection_absent is 0
            int size = au.Length - start;
            var payload = new byte[4 + size];
            payload[0] = 0;
            payload[1] = 16;
            payload[2] = (byte)(size >> 5);
            payload[3] = (byte)((size & 0x1F) << 3);
            Buffer.BlockCopy(au, start, payload, 4, size);

            var packet = new RTPPacket
            {
                PayloadType = (int)PayloadType,
                SequenceNumber = _sequenceNumber++,
                Timestamp = _timestamp,
                SSRC = SSRC,
                Marker = true, // the packet ends an access unit
                DataPointer = payload,
            };
            _timestamp += (uint)Math.Round(encoded.EndTime * ClockResolution);
            var frame = new RTPFrame();
            frame.AddPacket(packet);
            return frame;
        }
    }
}
