// Stand-in for the StreamCoders media SDK, which cannot be had here: RTP sessions, senders,
// receivers and participants over UDP sockets (RFC 3550), as 009_ZenreNoAudioMediaSuite uses
// them. It is not the SDK's code. No RTCP is sent; the RTCP endpoints of a participant are
// accepted and not used.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace StreamCoders.Network
{
    /// <summary>
    /// Joins senders and receivers. Send hands a frame's packets to every sender; packets that
    /// arrive at a receiver's participants come out through the NewRTPPacket callback, on the
    /// socket's receive thread.
    /// </summary>
    public class RTPSession : IDisposable
    {
        /// <summary>A received packet and the whole datagram it came in. The result is not used.</summary>
        public delegate bool NewRTPPacket_Callback(RTPPacket packet, byte[] rawBuffer);
        /// <summary>A received RTCP datagram (RTCP sharing the RTP port, RFC 5761).</summary>
        public delegate void NewRTCPPacket_Callback(byte[] rawBuffer);
        /// <summary>A packet arrived from a synchronisation source not seen before in this session.</summary>
        public delegate void NewSSRC_Callback(uint ssrc);

        public NewRTPPacket_Callback NewRTPPacket;
        public NewRTCPPacket_Callback NewRTCPPacket;
        public NewSSRC_Callback NewSSRC;

        private readonly List<RTPSender> _senders = new List<RTPSender>();
        private readonly List<RTPReceiver> _receivers = new List<RTPReceiver>();
        private readonly HashSet<uint> _sources = new HashSet<uint>();

        public void AddSender(RTPSender sender)
        {
            lock (_senders)
                _senders.Add(sender);
        }

        public void RemoveSender(RTPSender sender)
        {
            lock (_senders)
                _senders.Remove(sender);
        }

        public void AddReceiver(RTPReceiver receiver)
        {
            lock (_receivers)
                _receivers.Add(receiver);
            receiver.Session = this;
        }

        public void RemoveReceiver(RTPReceiver receiver)
        {
            lock (_receivers)
                _receivers.Remove(receiver);
            if (receiver.Session == this)
                receiver.Session = null;
        }

        /// <summary>Sends every packet of the frame through every sender. The frame keeps its packets.</summary>
        public void Send(RTPFrame frame)
        {
            RTPSender[] senders;
            lock (_senders)
                senders = _senders.ToArray();
            foreach (IRTPPacket packet in frame.Packets)
            {
                byte[] datagram = RTPPacket.ToDatagram(packet);
                foreach (RTPSender sender in senders)
                    sender.Send(datagram);
            }
        }

        internal void Deliver(byte[] datagram)
        {
            if (datagram.Length >= 2 && datagram[1] >= 192 && datagram[1] <= 223)
            {
                NewRTCPPacket?.Invoke(datagram);
                return;
            }
            RTPPacket packet;
            try
            {
                packet = new RTPPacket(datagram);
            }
            catch (ArgumentException)
            {
                return; // not an RTP packet: dropped
            }
            bool newSource;
            lock (_sources)
                newSource = _sources.Add(packet.SSRC);
            if (newSource)
                NewSSRC?.Invoke(packet.SSRC);
            NewRTPPacket?.Invoke(packet, datagram);
        }

        public void Dispose()
        {
            lock (_senders)
                _senders.Clear();
            RTPReceiver[] receivers;
            lock (_receivers)
            {
                receivers = _receivers.ToArray();
                _receivers.Clear();
            }
            foreach (RTPReceiver receiver in receivers)
                if (receiver.Session == this)
                    receiver.Session = null;
        }
    }

    /// <summary>Sends a session's packets to the remote endpoint of each of its participants.</summary>
    public class RTPSender : IDisposable
    {
        private readonly List<RTPParticipant> _participants = new List<RTPParticipant>();

        public void AddParticipant(RTPParticipant participant)
        {
            lock (_participants)
                _participants.Add(participant);
        }

        public void RemoveParticipant(RTPParticipant participant)
        {
            lock (_participants)
                _participants.Remove(participant);
        }

        internal void Send(byte[] datagram)
        {
            RTPParticipant[] participants;
            lock (_participants)
                participants = _participants.ToArray();
            foreach (RTPParticipant participant in participants)
                participant.Send(datagram);
        }

        public void Dispose()
        {
            lock (_participants)
                _participants.Clear();
        }
    }

    /// <summary>Hands the packets that arrive at its participants' local ports to its session.</summary>
    public class RTPReceiver : IDisposable
    {
        private readonly List<RTPParticipant> _participants = new List<RTPParticipant>();

        internal RTPSession Session { get; set; }

        public void AddParticipant(RTPParticipant participant)
        {
            lock (_participants)
                _participants.Add(participant);
            participant.AddReceiver(this);
        }

        public void RemoveParticipant(RTPParticipant participant)
        {
            lock (_participants)
                _participants.Remove(participant);
            participant.RemoveReceiver(this);
        }

        internal void Deliver(byte[] datagram)
        {
            RTPSession session = Session;
            if (session != null)
                session.Deliver(datagram);
        }

        public void Dispose()
        {
            RTPParticipant[] participants;
            lock (_participants)
            {
                participants = _participants.ToArray();
                _participants.Clear();
            }
            foreach (RTPParticipant participant in participants)
                participant.RemoveReceiver(this);
        }
    }

    /// <summary>
    /// One end of an RTP flow: a UDP socket bound to the local endpoint (shared with any other
    /// participant on the same local port) and the remote endpoint that packets are sent to. Every
    /// datagram arriving at the local port goes to the participant's receivers, whoever sent it.
    /// </summary>
    public class RTPParticipant : IDisposable
    {
        private readonly List<RTPReceiver> _receivers = new List<RTPReceiver>();
        private UdpPort _port;
        private volatile bool _receiving = true;

        public RTPParticipant(IPEndPoint localRTPEndpoint, IPEndPoint remoteRTPEndpoint, IPEndPoint localRTCPEndpoint, IPEndPoint remoteRTCPEndpoint)
        {
            RemoteRTPEndpoint = remoteRTPEndpoint;
            _port = UdpPort.Open(localRTPEndpoint, this);
            LocalRTPEndpoint = new IPEndPoint(localRTPEndpoint.Address, _port.Port);
        }

        /// <summary>The local endpoint, with the port actually bound (a requested port 0 is filled in).</summary>
        public IPEndPoint LocalRTPEndpoint { get; private set; }

        public IPEndPoint RemoteRTPEndpoint { get; private set; }

        /// <summary>Stops handing arriving packets on; the socket stays open for sending until Dispose.</summary>
        public void StopReceive()
        {
            _receiving = false;
        }

        internal void AddReceiver(RTPReceiver receiver)
        {
            lock (_receivers)
                _receivers.Add(receiver);
        }

        internal void RemoveReceiver(RTPReceiver receiver)
        {
            lock (_receivers)
                _receivers.Remove(receiver);
        }

        internal void Send(byte[] datagram)
        {
            UdpPort port = _port;
            if (port != null && RemoteRTPEndpoint != null)
                port.Send(datagram, RemoteRTPEndpoint);
        }

        internal void Deliver(byte[] datagram)
        {
            if (!_receiving)
                return;
            RTPReceiver[] receivers;
            lock (_receivers)
                receivers = _receivers.ToArray();
            foreach (RTPReceiver receiver in receivers)
                receiver.Deliver(datagram);
        }

        public void Dispose()
        {
            _receiving = false;
            UdpPort port = Interlocked.Exchange(ref _port, null);
            if (port != null)
                port.Close(this);
        }
    }

    /// <summary>A bound UDP socket and its receive thread, shared by the participants on one local port.</summary>
    internal sealed class UdpPort
    {
        private static readonly Dictionary<int, UdpPort> Bound = new Dictionary<int, UdpPort>();

        private readonly Socket _socket;
        private readonly List<RTPParticipant> _users = new List<RTPParticipant>();

        private UdpPort(IPEndPoint local)
        {
            _socket = new Socket(local.AddressFamily, SocketType.Dgram, ProtocolType.Udp);
            _socket.Bind(local);
            Port = ((IPEndPoint)_socket.LocalEndPoint).Port;
            var thread = new Thread(Receive) { IsBackground = true, Name = "RTP receive " + Port };
            thread.Start();
        }

        public int Port { get; private set; }

        public static UdpPort Open(IPEndPoint local, RTPParticipant user)
        {
            lock (Bound)
            {
                UdpPort port;
                if (local.Port == 0 || !Bound.TryGetValue(local.Port, out port))
                {
                    port = new UdpPort(local);
                    Bound[port.Port] = port;
                }
                port._users.Add(user);
                return port;
            }
        }

        public void Close(RTPParticipant user)
        {
            lock (Bound)
            {
                _users.Remove(user);
                if (_users.Count > 0)
                    return;
                Bound.Remove(Port);
            }
            _socket.Close();
        }

        public void Send(byte[] datagram, IPEndPoint remote)
        {
            _socket.SendTo(datagram, remote);
        }

        private void Receive()
        {
            var buffer = new byte[65536];
            while (true)
            {
                EndPoint from = new IPEndPoint(_socket.AddressFamily == AddressFamily.InterNetworkV6 ? IPAddress.IPv6Any : IPAddress.Any, 0);
                int length;
                try
                {
                    length = _socket.ReceiveFrom(buffer, ref from);
                }
                catch (SocketException e) when (e.SocketErrorCode == SocketError.ConnectionReset)
                {
                    continue; // an ICMP "port unreachable" for an earlier send (Windows reports it here)
                }
                catch (Exception e) when (e is SocketException || e is ObjectDisposedException)
                {
                    return; // the socket was closed
                }
                var datagram = new byte[length];
                Buffer.BlockCopy(buffer, 0, datagram, 0, length);
                RTPParticipant[] users;
                lock (Bound)
                    users = _users.ToArray();
                foreach (RTPParticipant user in users)
                {
                    try
                    {
                        user.Deliver(datagram);
                    }
                    catch (Exception)
                    {
                        // A failing packet handler loses that packet, not the socket's receive thread.
                    }
                }
            }
        }
    }
}
