/*
 * Plays a studio line's handset audio through local sound cards by pairing a VoiceDevice with an
 * Opus RTP media session. The constructor connects, trims the input and output card names and
 * builds the media suite; line-state events then start or stop the stream for the port each event
 * carries. _rtpPort records the remote port now streaming, with 0 meaning none, so a repeated
 * event for the same port does nothing and a new port first stops the old stream. Any failure
 * while setting up, starting or stopping marks the device unavailable and disposes it.
 */
using ZenreNo.Audio;
using ZenreNo.Audio.MediaSuite;
using System;
using System.Collections.Generic;
using System.Net;
using VelroTo.VX;
using Core.Tools;
using Core.Model;

namespace Core.Brabevex
{
    public class UsbHeadSet : VoiceDevice
    {
        private AudioDeviceMediaSuite _audio;
        private int _rtpPort;
        private bool _disposed;
        private string _soundCardIn = "";
        private string _soundCardOut = "";
        public UsbHeadSet(ConnectionInfo connectionDetails, int studioID, string soundCardIn, string soundCardOut, IPAddress receiveAudioIP, BrabevexModel _brabevexModel) : base(connectionDetails, studioID, receiveAudioIP, true, _brabevexModel)
        {
            Connect();
            // Names longer than 32 characters are cut to their first 32 before the media suite is
            // built with them.
            _soundCardIn = soundCardIn.Length > 32 ? soundCardIn.Substring(0, 32) : soundCardIn;
            _soundCardOut = soundCardOut.Length > 32 ? soundCardOut.Substring(0, 32) : soundCardOut;
            SetupAudioDevice();
        }

        private void SetupAudioDevice()
        {
            try
            {
                TimeSpan packetWriteThreshold = TimeSpan.FromMilliseconds(100);
                TimeSpan networkPacketDelayToleranceDuration = TimeSpan.FromMilliseconds(20);

                TimeSpan networkJitterSampleDuration = TimeSpan.FromMilliseconds(50);
                int networkJitterDynamicTargettingSampleLimit = 2;

                // In cases where we are unable to determine the framesize, i.e. unsupported CODEC, we fall back to this value.
                TimeSpan unknownFrameSize = TimeSpan.FromMilliseconds(20);

                // Opus is the only codec placed in the list of acceptable remote codecs.
                List<CodecDefinition.Codecs> acceptableRemoteCodecs = new List<CodecDefinition.Codecs>();

                acceptableRemoteCodecs.Add(CodecDefinition.Codecs.Opus);
                _audio = new AudioDeviceMediaSuite('A', "VX voice device", _soundCardIn, 0, _soundCardOut, 0, null,
                    null, packetWriteThreshold, networkPacketDelayToleranceDuration,
                    networkJitterSampleDuration, networkJitterDynamicTargettingSampleLimit, unknownFrameSize,
                    acceptableRemoteCodecs, (Asio)null);
                // Availability is reported only after the media suite constructor returns; if it
                // throws, the catch reports false and disposes instead.
                AvailabilityChanged(true);
            }
            catch (Exception ex)
            {
                logger.WriteError("Failed to setup USB headset. Error: {0} ", ex.Message);
                AvailabilityChanged(false);
                Dispose();
            }
        }

        private void StartHandsetAudio(int port)
        {
            try
            {
                // If the event names the port already streaming, nothing happens.
                if (port != _rtpPort)
                {
                    // A nonzero current port means a stream is live, so it is stopped before the
                    // new one starts.
                    if (_rtpPort != 0)
                    {
                        StopHandsetAudio();
                    }
                    logger.WriteVerbose($"Starting pc headset audio, local ip {ReceiveAudioIP.ToString()}:40000, remote: {ConnectionDetails.IPAddress}:{port}");
                    // The local side always uses port 40000 on ReceiveAudioIP, whatever the remote
                    // port is.
                    IPEndPoint localEndPoint = new IPEndPoint(ReceiveAudioIP, 40000);
                    IPEndPoint remoteEndPoint = new IPEndPoint(ConnectionDetails.IPAddress, port);
                    CodecDefinition OpusCodec = new CodecDefinition(CodecDefinition.Codecs.Opus,
                        RTPAVPProfile.Opus, uint.Parse("8000"), 16000, uint.Parse("1"));

                    // Both SDP bodies describe the same Opus codec in sendrecv direction and
                    // differ only in their endpoint.
                    string localSDPBody = Helper.GetSDPBody(localEndPoint, CodecDefinition.SessionDirection.sendrecv,
                        OpusCodec);
                    string remoteSDPBody = Helper.GetSDPBody(remoteEndPoint, CodecDefinition.SessionDirection.sendrecv,
                        OpusCodec);
                    OpusCodec.ConnectionEndpoint = remoteEndPoint;
                    // Empty GUIDs identify the call; StopHandsetAudio stops it with the same
                    // Guid.Empty.
                    _audio.StartAudio(new PhonecallAudioDetails(Guid.Empty, Guid.Empty, remoteSDPBody,
                        localSDPBody, localEndPoint, false, TimeSpan.FromMilliseconds(20)));
                    // Recorded only after StartAudio returns, so a failed start leaves the value
                    // set by any earlier stop.
                    _rtpPort = port;
                }
            }
            catch (Exception ex)
            {
                logger.WriteError(
                    "Failed to start audio on port {0} for USB headset. Setting usb device to unavailable. Error: {1} stack:{2}",
                    port, ex.Message, ex.StackTrace);
                AvailabilityChanged(false);
                Dispose();
            }
        }

        private void StopHandsetAudio()
        {
            try
            {
                if (_rtpPort != 0)
                {
                    // The guard keeps StopAudio from being called when no stream has been started.
                    _audio.StopAudio(Guid.Empty);
                    _rtpPort = 0;
                }
            }
            catch (Exception ex)
            {
                logger.WriteError("Failed to stop audio for USB headset. Setting usb device to unavailable. Error: {0} ", ex.Message);
                AvailabilityChanged(false);
                Dispose();
            }
        }

        public override void Studio_OnLineStateChanged(object sender, VxStudioLineStateChangedEventArgs e)
        {
            // The base handler runs first and lies outside the try below, so its exceptions are
            // not caught here.
            base.Studio_OnLineStateChanged(sender, e);
            try
            {
                if (e.LineState == VxStudioLineStateChangedEventArgs.VxLineState.ON_HANDSET)
                {
                    switch (e.CallState)
                    {
                        case VxStudioLineStateChangedEventArgs.VxCallState.ESTABLISHED:
                        case VxStudioLineStateChangedEventArgs.VxCallState.RINGING_OUT:

                            // In an established or ringing-out event, a zero port tears the stream
                            // down; other call states are ignored.
                            if (e.Port != 0)
                            {
                                StartHandsetAudio(e.Port);
                            }
                            else
                            {
                                StopHandsetAudio();
                            }
                            break;
                    }
                }
                else
                {
                    logger.WriteLine("Non onhandset mesg");
                }
            }
            catch (Exception ex)
            {
                logger.WriteError("LineChange - " + ex.ToString());
            }
        }
        /// <summary>
        /// The failure paths above call this too, so any audio error disposes the whole device and
        /// not just the stream.
        /// </summary>
        public void Dispose()
        {
            logger.WriteError("Disposing PC Headset");
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public override void Dispose(bool disposing)
        {
            if (_disposed) return;
            // Studio is unsubscribed and disposed even when disposing is false; the _disposed flag
            // makes later calls return at once.
            if (Studio != null)
            {
                Studio.OnLineStateChanged -= Studio_OnLineStateChanged;
                base.Studio.Dispose();
            }
            if (disposing)
            {
                _audio?.DisposeWavePlayer();

                _audio?.Dispose();

                AvailabilityChanged(false);
            }
            _disposed = true;
        }
    }

}
