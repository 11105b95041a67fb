/*
 * Records a call by listening to two multicast audio channels, studio and caller, and handing
 * their audio to a DeviceRecorder that writes a stereo WAV file. The constructor binds one UDP
 * socket per channel. StartRecording arms an asynchronous receive loop on each socket, joins both
 * groups and starts the file. Each received datagram is parsed as RTP, its payload cut down to
 * 16-bit mono and queued in that channel's ByteStreamBuffer. Only the studio callback drains the
 * queues, passing equal 960-byte blocks from both to Save. StopRecording leaves the groups and
 * clears IsRecording, which makes each loop end at its next callback.
 */
using System;
using System.Net;
using System.Net.Sockets;
using VelroTo.Common;

namespace Core.Brabevex.Recording
{
    public class VxHybridRecorder : IDisposable
    {
        private DeviceRecorder _dvcRecorder;

        public DeviceRecorder Recorder
        {
            get { return _dvcRecorder; }
        }
        
        private readonly ByteStreamBuffer _incomingBytesStudio;
        private readonly ByteStreamBuffer _incomingBytesCaller;
        private readonly UdpClient _udpClientStudio;
        private readonly UdpClient _udpClientCaller;
        private IPEndPoint _localEpStudio;
        private IPEndPoint _localEpCaller;

        private readonly string _localIpLw;
        private readonly IPAddress _multicastAddressStudio;
        private readonly IPAddress _multicastAddressCaller;

        private readonly SwitchLog _log;

        /// <summary>
        /// Read by both receive callbacks: while false they stop re-arming and let their loop end.
        /// </summary>
        public bool IsRecording = false;
        /// <summary>
        /// Tracks whether a studio receive is still pending, so StartRecording never starts a
        /// second concurrent loop on the same socket.
        /// </summary>
        private bool _studioStartReceiving = false;
        private bool _callerStartReceiving = false;

        public VxHybridRecorder(string localIP, int multicastChannelStudio, int multicastChannelCaller, string recordingFolder)
        {
            _log = new SwitchLog("LivewireRecorder", "LivewireRecorder", 
                                 System.Diagnostics.TraceLevel.Info, Log.Instance);
            _dvcRecorder = new DeviceRecorder(recordingFolder);

            _incomingBytesStudio = new ByteStreamBuffer($"LwRecorderStudio:{multicastChannelStudio}", false);
            _incomingBytesCaller = new ByteStreamBuffer($"LwRecorderCaller:{multicastChannelCaller}", false);

            // Channel numbers become group addresses here, once, and are reused for every join and
            // drop.
            _multicastAddressStudio = ToLivewireAddress(multicastChannelStudio);
            _multicastAddressCaller = ToLivewireAddress(multicastChannelCaller);
            _localIpLw = localIP;
            // Both sockets bind the same local port 5004. ReuseAddress, set before Bind, lets the
            // second bind succeed. Linux delivers a group's packets only to sockets bound to the
            // group (or any) address, not to the interface address that Windows takes.
            bool unix = Environment.OSVersion.Platform == PlatformID.Unix;
            _localEpStudio = new IPEndPoint(unix ? _multicastAddressStudio : IPAddress.Parse(_localIpLw), 5004);
            _localEpCaller = new IPEndPoint(unix ? _multicastAddressCaller : IPAddress.Parse(_localIpLw), 5004);

            _udpClientStudio = new UdpClient { DontFragment = true, ExclusiveAddressUse = false };
            _udpClientStudio.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            _udpClientStudio.Client.Bind(_localEpStudio);
            _log?.WriteLine($"Creating LiveWire Recorder for STUDIO AUDIO channel - input: \'{multicastChannelStudio}\'({_multicastAddressStudio}) (using IpEndpoint:{_localIpLw})");

            _udpClientCaller = new UdpClient { DontFragment = true, ExclusiveAddressUse = false };
            _udpClientCaller.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            _udpClientCaller.Client.Bind(_localEpCaller);
            _log?.WriteLine($"Creating LiveWire Recorder for CALLER AUDIO channel - input: \'{multicastChannelCaller}\'({_multicastAddressCaller}) (using IpEndpoint:{_localIpLw})");
        }

        #region Dispose

        public void Dispose()
        {
            _log?.WriteLine("Disposing LiveWire Recorder");
            // Stopping first lets DeviceRecorder close the stream and build the WAV before the
            // sockets are closed. Recorder.Dispose then calls Stop again, which with the stream
            // and temporary path already null only logs.
            if (IsRecording)
            {
                StopRecording();
            }
            _udpClientCaller.Close();
            _udpClientStudio.Close();
            _incomingBytesCaller.Clear();
            _incomingBytesStudio.Clear();
            Recorder.Dispose();
        }

        #endregion

        #region Public Members

        public void StartRecording(string studioName, string showName, int deviceID)
        {
            // IsRecording is set before the receives are armed, so a callback that fires at once
            // does not see false and end its loop.
            IsRecording = true;
            if (!_callerStartReceiving)
            {
                _udpClientCaller.BeginReceive(ReceiveMulticastCaller, _udpClientCaller);
                _callerStartReceiving = true;
            }

            if (!_studioStartReceiving)
            {
                _udpClientStudio.BeginReceive(ReceiveMulticastStudio, _udpClientStudio);
                _studioStartReceiving = true;
            }

            _udpClientStudio.JoinMulticastGroup(_multicastAddressStudio, IPAddress.Parse(_localIpLw));
            _udpClientCaller.JoinMulticastGroup(_multicastAddressCaller, IPAddress.Parse(_localIpLw));

            // Packets can arrive before the file is open. Save returns without writing while the
            // recorder is not running, so those blocks are dropped.
            Recorder?.Start(studioName, showName, deviceID);
        }

        public void StopRecording()
        {
            _udpClientStudio?.DropMulticastGroup(_multicastAddressStudio);
            _udpClientCaller?.DropMulticastGroup(_multicastAddressCaller);
            IsRecording = false;
            Recorder?.Stop();
        }
        #endregion

        /// <summary>
        /// Splits the absolute channel number into two address octets. Example: 300 gives 1 and 44,
        /// so 239.192.1.44. Zero and negative numbers use 239.193, so -5 gives 239.193.0.5.
        /// </summary>
        public static IPAddress ToLivewireAddress(int channelNumber)
        {
            int rem;
            var high = Math.DivRem(Math.Abs(channelNumber), 256, out rem);

            return IPAddress.Parse(channelNumber > 0
                ? $"239.192.{high}.{rem}"
                : $"239.193.{high}.{rem}");
        }

        #region Private Members

        private void ReceiveMulticastStudio(IAsyncResult ar)
        {
            if (!IsRecording)
            {
                _studioStartReceiving = false;
                return;
            }

            try
            {
                // EndReceive overwrites _localEpStudio with the sender's endpoint. The socket
                // stays bound to its original local address.
                var data = _udpClientStudio.EndReceive(ar, ref _localEpStudio);
                if (data != null && data.Length != 0)
                {
                    var audioData = ConvertTo48K16BitMono(RtpMessage.Deserialize(data).Payload);
                    _incomingBytesStudio.Add(audioData);

                    // 960 bytes of 16-bit mono are 480 samples, 10 ms at the 48 kHz rate
                    // DeviceRecorder's WAV header declares. Blocks are written only when both
                    // channels have one, so the two sides of the stereo file stay the same length.
                    if (_incomingBytesStudio.BufferCount >= 960
                        && _incomingBytesCaller.BufferCount >= 960)
                    {
                        _dvcRecorder.Save(_incomingBytesStudio.GetData(960, false), 
                                          _incomingBytesCaller.GetData(960, false));
                    }
                }

                if (IsRecording && _udpClientStudio?.Client != null && _udpClientStudio.Client.IsBound)
                {
                    _udpClientStudio.BeginReceive(ReceiveMulticastStudio, _udpClientStudio);
                }
                else
                {
                    _studioStartReceiving = false;
                }
            }
            catch (Exception ex)
            {
                _log?.WriteError(ex.ToString());
                try
                {
                    // A failed packet does not end the loop: receiving is re-armed when still
                    // possible. Otherwise the flag is cleared so the next StartRecording restarts
                    // it.
                    if (IsRecording && _udpClientStudio?.Client != null && _udpClientStudio.Client.IsBound)
                    {
                        _udpClientStudio.BeginReceive(ReceiveMulticastStudio, _udpClientStudio);
                        return;
                    }
                }
                catch (Exception ex2)
                {
                    _log?.WriteError(ex2.ToString());
                }
                _studioStartReceiving = false;
            }
        }

        private void ReceiveMulticastCaller(IAsyncResult ar)
        {
            if (!IsRecording)
            {
                _callerStartReceiving = false;
                return;
            }

            try
            {
                var data = _udpClientCaller.EndReceive(ar, ref _localEpCaller);
                if (data != null && data.Length != 0)
                {
                    // The caller side only buffers. Its data reaches the file when the studio
                    // callback next finds 960 bytes in both buffers.
                    var audioData = ConvertTo48K16BitMono(RtpMessage.Deserialize(data).Payload);
                    _incomingBytesCaller.Add(audioData);
                }

                if (IsRecording && _udpClientCaller?.Client != null && _udpClientCaller.Client.IsBound)
                {
                    _udpClientCaller.BeginReceive(ReceiveMulticastCaller, _udpClientCaller);
                }
                else
                {
                    _callerStartReceiving = false;
                }
            }
            catch (Exception ex)
            {
                _log?.WriteError(ex.ToString());
                try
                {
                    if (IsRecording && _udpClientCaller?.Client != null && _udpClientCaller.Client.IsBound)
                    {
                        _udpClientCaller.BeginReceive(ReceiveMulticastCaller, _udpClientCaller);
                        return;
                    }
                }
                catch (Exception ex2)
                {
                    _log?.WriteError(ex2.ToString());
                }
                _callerStartReceiving = false;
            }
        }
        #endregion

        #region Codec

        /// <summary>
        /// Keeps the first two bytes of each six-byte group in reversed order, turning a big-endian
        /// pair into the little-endian order the WAV data uses. Trailing bytes short of a full
        /// group are dropped. Example: a 1440-byte payload holds 240 groups and yields 480 bytes.
        /// </summary>
        public static byte[] ConvertTo48K16BitMono(byte[] payload)
        {
            // 2 bytes 48K when mono, 
            var target = new byte[((payload.Length / 2) / 3) * 2];
            int pos = 0;
            for (int i = 0; i + 6 <= payload.Length; i += 6)
            {
                target[pos++] = payload[i + 1];
                target[pos++] = payload[i];
            }

            return target;
        }
        #endregion
    }
}
