// Stand-in for the StreamCoders media SDK, which cannot be had here: RTP packets and frames as
// RFC 3550 defines them (the 12-byte fixed header and the payload), with the members that
// 009_ZenreNoAudioMediaSuite calls. It is not the SDK's code.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace StreamCoders.Network
{
    /// <summary>The fields of one RTP packet, read-only.</summary>
    public interface IRTPPacket
    {
        int Version { get; }
        bool Marker { get; }
        int PayloadType { get; }
        ushort SequenceNumber { get; }
        uint Timestamp { get; }
        uint SSRC { get; }
        /// <summary>The payload (the bytes after the header).</summary>
        byte[] DataPointer { get; }
        /// <summary>Length of the payload in bytes.</summary>
        int DataSize { get; }
    }

    /// <summary>One RTP packet: built field by field for sending, or parsed from a datagram.</summary>
    public class RTPPacket : IRTPPacket
    {
        public RTPPacket()
        {
            Version = 2;
            DataPointer = new byte[0];
        }

        /// <summary>
        /// Parses a datagram: the fixed header, then CSRCs and a header extension are skipped and
        /// padding is cut off (RFC 3550 5.1, 5.3.1). Throws ArgumentException for a datagram that is
        /// not RTP version 2 or is shorter than its header says.
        /// </summary>
        public RTPPacket(byte[] datagram)
        {
            if (datagram == null || datagram.Length < 12)
                throw new ArgumentException("Shorter than an RTP header", "datagram");
            Version = datagram[0] >> 6;
            if (Version != 2)
                throw new ArgumentException("Not RTP version 2", "datagram");
            bool padding = (datagram[0] & 0x20) != 0;
            bool extension = (datagram[0] & 0x10) != 0;
            int offset = 12 + 4 * (datagram[0] & 0x0F);
            Marker = (datagram[1] & 0x80) != 0;
            PayloadType = datagram[1] & 0x7F;
            SequenceNumber = (ushort)(datagram[2] << 8 | datagram[3]);
            Timestamp = ReadUInt32(datagram, 4);
            SSRC = ReadUInt32(datagram, 8);
            if (extension)
            {
                if (offset + 4 > datagram.Length)
                    throw new ArgumentException("RTP header extension cut short", "datagram");
                offset += 4 + 4 * (datagram[offset + 2] << 8 | datagram[offset + 3]);
            }
            int end = datagram.Length - (padding ? datagram[datagram.Length - 1] : 0);
            if (offset > end)
                throw new ArgumentException("RTP header longer than the packet", "datagram");
            DataPointer = new byte[end - offset];
            Buffer.BlockCopy(datagram, offset, DataPointer, 0, DataPointer.Length);
        }

        public int Version { get; set; }
        public bool Marker { get; set; }
        public int PayloadType { get; set; }
        public ushort SequenceNumber { get; set; }
        public uint Timestamp { get; set; }
        public uint SSRC { get; set; }
        public byte[] DataPointer { get; set; }
        public int DataSize { get { return DataPointer == null ? 0 : DataPointer.Length; } }

        /// <summary>The datagram for a packet: a 12-byte header (no CSRC, extension or padding) and the payload.</summary>
        internal static byte[] ToDatagram(IRTPPacket packet)
        {
            int size = packet.DataSize;
            var datagram = new byte[12 + size];
            datagram[0] = (byte)(packet.Version << 6);
            datagram[1] = (byte)((packet.Marker ? 0x80 : 0) | (packet.PayloadType & 0x7F));
            datagram[2] = (byte)(packet.SequenceNumber >> 8);
            datagram[3] = (byte)packet.SequenceNumber;
            WriteUInt32(datagram, 4, packet.Timestamp);
            WriteUInt32(datagram, 8, packet.SSRC);
            if (size > 0)
                Buffer.BlockCopy(packet.DataPointer, 0, datagram, 12, size);
            return datagram;
        }

        private static uint ReadUInt32(byte[] b, int i)
        {
            return (uint)(b[i] << 24 | b[i + 1] << 16 | b[i + 2] << 8 | b[i + 3]);
        }

        private static void WriteUInt32(byte[] b, int i, uint v)
        {
            b[i] = (byte)(v >> 24);
            b[i + 1] = (byte)(v >> 16);
            b[i + 2] = (byte)(v >> 8);
            b[i + 3] = (byte)v;
        }
    }

    /// <summary>
    /// The packets of one media frame (one or more packets; 009's jitter buffer groups the packets
    /// that share a timestamp). Packets are taken out in the order they were added.
    /// </summary>
    public class RTPFrame : IDisposable
    {
        private readonly List<IRTPPacket> _packets = new List<IRTPPacket>();
        private readonly DateTime _created = DateTime.UtcNow;
        private uint _timestamp;

        public void AddPacket(IRTPPacket packet)
        {
            lock (_packets)
            {
                if (_packets.Count == 0)
                    _timestamp = packet.Timestamp;
                _packets.Add(packet);
            }
        }

        /// <summary>The next packet, left in the frame; null when the frame is empty.</summary>
        public IRTPPacket Peek()
        {
            lock (_packets)
                return _packets.Count > 0 ? _packets[0] : null;
        }

        /// <summary>Takes the next packet out of the frame; null when the frame is empty.</summary>
        public IRTPPacket GetNextPacket()
        {
            lock (_packets)
            {
                if (_packets.Count == 0)
                    return null;
                IRTPPacket packet = _packets[0];
                _packets.RemoveAt(0);
                return packet;
            }
        }

        public int PacketCount
        {
            get { lock (_packets) return _packets.Count; }
        }

        /// <summary>The earliest sequence number in the frame, in 16-bit serial order (65535 comes before 0).</summary>
        public ushort LowestSequenceNumber
        {
            get
            {
                lock (_packets)
                {
                    if (_packets.Count == 0)
                        return 0;
                    ushort lowest = _packets[0].SequenceNumber;
                    foreach (IRTPPacket p in _packets)
                        if ((short)(p.SequenceNumber - lowest) < 0)
                            lowest = p.SequenceNumber;
                    return lowest;
                }
            }
        }

        /// <summary>The RTP timestamp of the first packet added.</summary>
        public uint Timestamp
        {
            get { return _timestamp; }
        }

        public int TotalPayloadSize
        {
            get { lock (_packets) return _packets.Sum(p => p.DataSize); }
        }

        /// <summary>Time since the frame was made.</summary>
        public TimeSpan Age
        {
            get { return DateTime.UtcNow - _created; }
        }

        internal IRTPPacket[] Packets
        {
            get { lock (_packets) return _packets.ToArray(); }
        }

        public void Dispose()
        {
            lock (_packets)
                _packets.Clear();
        }
    }

    /// <summary>RTP sequence numbers, which are 16 bits and wrap.</summary>
    public class ExtendedSequenceNumber
    {
        /// <summary>The sequence number after current: current + 1, and 0 after 65535.</summary>
        public ushort GetNextSequenceNumber(ushort current)
        {
            return unchecked((ushort)(current + 1));
        }
    }

    public static class Helper
    {
        /// <summary>
        /// The first IPv4 address of a network interface that is up and is not the loopback;
        /// 127.0.0.1 when there is none.
        /// </summary>
        public static IPAddress GetLocalIP()
        {
            foreach (NetworkInterface nic in NetworkInterface.GetAllNetworkInterfaces())
            {
                if (nic.OperationalStatus != OperationalStatus.Up || nic.NetworkInterfaceType == NetworkInterfaceType.Loopback)
                    continue;
                foreach (UnicastIPAddressInformation address in nic.GetIPProperties().UnicastAddresses)
                    if (address.Address.AddressFamily == AddressFamily.InterNetwork && !IPAddress.IsLoopback(address.Address))
                        return address.Address;
            }
            return IPAddress.Loopback;
        }
    }
}
