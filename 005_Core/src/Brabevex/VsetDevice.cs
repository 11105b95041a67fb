/*
 * Bridges a VSET handset, reached over an accepted TCP socket, to the Brabevex studio connection
 * that VoiceDevice creates. Newline-terminated text from the handset is buffered, rewritten to
 * carry the handset's audio address, and then forwarded to the studio, answered locally, or used
 * to start the studio login. Studio data flows back to the handset, with ON_HANDSET states tagged
 * with the unit's address. A timer pings the handset and tears the device down when no reply
 * arrives in time. Disposal stops the timer, detaches handlers, closes both connections and
 * reports the device as unavailable.
 */
using PrideVex.Network;
using VelroTo.VX;
using Core.Model;
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Timers;

namespace Core.Brabevex
{
    public class VsetDevice : VoiceDevice
    {
        private BinaryClientSimple _vSetClient;
        private System.Timers.Timer _keepAliveTimer;
        private ConnectionInfo _connectionDetails;
        /// <summary>
        /// Holds partial text from the socket until a chunk ending in Environment.NewLine completes
        /// a command.
        /// </summary>
        private string _dataString = "";
        private bool _disposed;
        /// <summary>
        /// Reset before each keep-alive ping and set by _vSetClient_Data when any complete line
        /// arrives, so any reply counts as proof of life, not only "pong cc".
        /// </summary>
        private ManualResetEvent _keepAlive;
        private TelnetClient _vsetTelnet;
        private IPAddress _brabevexUnitIP;
        private IPAddress _vsetIP;

        /// <summary>
        /// The handset's remote endpoint address becomes the base class's ReceiveAudioIP, so audio
        /// is routed to the handset itself; USBDevice is false, so logging uses the "VSET" source.
        /// </summary>
        public VsetDevice(ConnectionInfo connectionDetails, int studioID, TcpClient vsetClient, BrabevexModel _brabevexModel)
            : base(connectionDetails, studioID, ((IPEndPoint)vsetClient.Client.RemoteEndPoint).Address, false, _brabevexModel)
        {
            _keepAlive = new ManualResetEvent(false);
            _connectionDetails = connectionDetails;
            _vSetClient = new BinaryClientSimple(vsetClient);
            _vSetClient.Data += new BinaryClientSimple.DataEventHandler(_vSetClient_Data);
            _vSetClient.Disconnected += new BinaryClientSimple.DisconnectedEventHandler(_vSetClient_Disconnected);
            // Listening starts before the timer so a reply to the first ping can be buffered.
            _vSetClient.StartListening();
            // The first keep-alive fires after 15 s; the handler then drops the interval to 5 s
            // for later pings.
            _keepAliveTimer = new System.Timers.Timer(15000);
            _keepAliveTimer.Elapsed += _keepAliveTimer_Elapsed;
            _keepAliveTimer.Start();
            _brabevexUnitIP = connectionDetails.IPAddress;
            _vsetIP = ((IPEndPoint)vsetClient.Client.RemoteEndPoint).Address;

            // For system types other than Vx, the handset is told over telnet to ping the unit
            // itself.
            if (_brabevexModel.SystemType != BrabevexSystemType.Vx)
            {
                //Spin off a thread to do this as it could take a while to complete
                Thread t = new Thread(() => SetupPingReminder(_vsetIP, connectionDetails.IPAddress.ToString()));
                t.Start();
            }
        }

        /// <summary>
        /// Opens a telnet session to the handset, logs in, and issues a ping to the Brabevex unit
        /// with the -i 60 option. Failures are logged and do not propagate to the constructor's
        /// thread.
        /// </summary>
        private void SetupPingReminder(IPAddress vsetIP, string brabevexIP)
        {
            try
            {
                _vsetTelnet = new TelnetClient(vsetIP.ToString());
                if (_vsetTelnet.IsConnected)
                {
                    _vsetTelnet.Login("user", "", 5000);
                    _vsetTelnet.WriteLine($"ping {brabevexIP} -i 60");
                    logger.WriteLine("Connected to vset {0} to setup ping reminder for {1}.", vsetIP.ToString(), brabevexIP);
                }
                else
                {
                    logger.WriteWarning("Could not connect to vset {0} to setup ping reminder for brabevex unit {1}.", vsetIP.ToString(), brabevexIP);
                }
            }
            catch (Exception e)
            {
                logger.WriteError($"Failed to setup ping reminder for vset {vsetIP.ToString()} for brabevex unit {brabevexIP}", e);
                _vsetTelnet.Dispose();
            }
        }

        private void _binaryClient_Disconnected(object sender, EventArgs e)
        {
        }

        private void _binaryClient_Data(object sender, DataReceivedArgs e)
        {
            string UTF8String = Encoding.UTF8.GetString(e.DataReceived);
            string ASCIIString = Encoding.ASCII.GetString(e.DataReceived);
            string UTF7String = Encoding.UTF7.GetString(e.DataReceived);
            string BEUnicodeString = Encoding.BigEndianUnicode.GetString(e.DataReceived);
            string UTF32String = Encoding.UTF32.GetString(e.DataReceived);
            string UnicodeString = Encoding.Unicode.GetString(e.DataReceived);
            string DefaultString = Encoding.Default.GetString(e.DataReceived);
        }

        private void _remindIpTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            string message = "ping " + this._brabevexUnitIP.ToString();
            this.SendMessage(message);
        }

        private void SendMessage(string message)
        {
        }

        /// <summary>
        /// Appends the unit's address as raddr after ON_HANDSET and skips any command containing
        /// ON_HANDSET_EW. For example, `state=ON_HANDSET` becomes `state=ON_HANDSET,
        /// raddr="&lt;unit IP&gt;"`, and every plain occurrence in the command is replaced.
        /// </summary>
        private string AddReturnAdd(string command)
        {
            if (command.Contains("ON_HANDSET") && !command.Contains("ON_HANDSET_EW"))
                command = command.Replace("ON_HANDSET", $"ON_HANDSET, raddr=\"{_connectionDetails.IPAddress.ToString()}\"");
            return command;
        }

        /// <summary>
        /// Empty commands, or calls made after the client is gone, are ignored. The 2000-character
        /// cut applies only to the log text; the full command is sent with a trailing newline, and
        /// send errors are logged rather than thrown.
        /// </summary>
        private void SendCommandToVset(string command)
        {
            if (command.Length > 0 && _vSetClient != null)
            {
                command = AddReturnAdd(command);
                string sData = command.Length > 2000 ? command.Substring(0, 2000) : command;

                // Keep-alive pings are kept out of the verbose log.
                if (!sData.Contains("ping cc"))
                {
                    logger.WriteVerbose("Sending command to Vset " + sData);
                }

                try
                {
                    _vSetClient.SendData(String.Format(command + Environment.NewLine));
                }
                catch (Exception x)
                {
                    logger.WriteError($"Error sending command {command} to vset. Error {x.Message}");
                }
            }
        }

        /// <summary>
        /// This keep alive will kick every xx seconds and should get a response from the VSET via a 'pong cc'. If it does not, a command has gone missing and we need to reset the connections
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void _keepAliveTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            // The timer stops while this handler blocks so that ticks cannot overlap. Example: the
            // first tick comes at 15 s, then the handler waits up to 4 s; on a reply the timer
            // restarts, so the next ping comes 5 s later.
            _keepAliveTimer.Stop();
            if (_keepAliveTimer.Interval == 15000)
                _keepAliveTimer.Interval = 5000;
            _keepAlive.Reset();
            SendCommandToVset("ping cc");
            if (_keepAlive.WaitOne(4000))
            {
                //Had a successfull ping. Continue
                _keepAliveTimer.Start();
            }
            else
            {
                //No reply. Disconnect everything
                logger.WriteError("No ping received from VSET");
                // Listeners hear about the loss before teardown; Dispose(true) reports
                // unavailability again as part of cleanup.
                AvailabilityChanged(false);
                Dispose();
            }
        }

        /// <summary>
        /// Closing the socket from the handset's side tears down the studio connection as well.
        /// </summary>
        private void _vSetClient_Disconnected()
        {
            logger.WriteLine("Vset disconnected");
            Dispose(true);
        }

        private void _vSetClient_Data(BinaryClientSimple client, Byte[] data)
        {
            _dataString += System.Text.Encoding.UTF8.GetString(data);
            // The text is processed only once the buffer ends with a newline and holds more than
            // whitespace; a whitespace-only buffer keeps accumulating.
            if (_dataString.EndsWith(Environment.NewLine) && _dataString.Trim().Length > 0)
            {
                _dataString = _dataString.Trim();
                if (!_dataString.Contains("pong cc"))
                {
                    logger.WriteVerbose("Received command from vset " + _dataString);
                }
                // Any complete line satisfies the keep-alive wait in _keepAliveTimer_Elapsed.
                _keepAlive.Set();
                ProccessVsetCommand(_dataString);
                _dataString = "";
            }
        }

        /// <summary>
        /// The base constructor subscribes the virtual handlers, so this override receives studio
        /// events directly.
        /// </summary>
        public override void Studio_OnLineStateChanged(object sender, VxStudioLineStateChangedEventArgs e)
        {
            base.Studio_OnLineStateChanged(sender, e);
        }

        public override void Studio_OnDataReceived(object sender, VxTcpClientDataRecievedEventArgs e)
        {
            base.Studio_OnDataReceived(sender, e);
            string lowerData = e.Data.ToLower();
            // Studio output goes back to the handset, except pongs and login acknowledgements
            // ("logged="), and the check ignores case.
            if (!lowerData.Contains("pong cc") && !lowerData.Contains("logged="))
            {
                SendCommandToVset(e.Data);
            }
        }

        /// <summary>
        /// Forwards Vx system data to the handset in the same way, skipping pongs.
        /// </summary>
        private void _vxSystem_OnDataReceived(object sender, VxTcpClientDataRecievedEventArgs e)
        {
            string lowerData = e.Data.ToLower();
            logger.WriteVerbose("VxSystem received " + lowerData);
            if (!lowerData.Contains("pong cc"))
            {
                //Don't echo pings back to vset
                SendCommandToVset(e.Data);
            }
        }

        private string ProccessVsetCommand(string command)
        {
            string dataReceived = "";
            try
            {
                // Runs of spaces collapse to one so that the "handset = TRUE" match and the
                // first-word split below work on normalised text.
                command = new Regex("[ ]{2,}", RegexOptions.None).Replace(command, " ");

                command = command.Replace("handset = TRUE", "handset=TRUE");

                // Tells the studio where to send audio by adding the handset's address to off-hook
                // and ringer commands.
                if (command.Contains("handset=TRUE"))
                    command = command.Replace("handset=TRUE", $"handset=TRUE, ip=\"{ReceiveAudioIP.ToString()}\"");

                if (command.Contains("start cc.ringer"))
                    command = command.Replace("start cc.ringer", $"start cc.ringer, ip=\"{ReceiveAudioIP.ToString()}\"");

                // The first word picks the path. The first group goes to the studio with no reply
                // awaited. The second group waits up to 3 s for a reply through
                // SendMessagePassThrough. "ping" is answered locally, "login" connects the studio,
                // and "pong" is dropped.
                switch (command.Split(' ').First())
                {
                    case "seize":
                    case "stop":
                    case "delay_dump":
                    case "dtmf":
                    case "drop":
                    case "take":
                    case "call":
                    case "event":
                    case "update":
                    case "lock":
                    case "unlock":
                    case "busy_all":
                    case "ack":
                    case "start":
                        logger.WriteVerbose("Passing command {0} through to brabevex system", command);
                        Studio.SendMessage(command);
                        break;
                    case "select":
                    case "set":
                    case "raise":
                    case "im":
                    case "del":
                    case "get":
                    case "select_show":
                    case "sub":
                    case "unsub":
                    case "hold":
                        logger.WriteVerbose("SendMessagePassThough {0} through to brabevex system", command);
                        dataReceived = Studio.SendMessagePassThrough(command, TimeSpan.FromSeconds(3));
                        break;
                    case "ping":
                        SendCommandToVset("pong cc");
                        break;
                    case "login":
                        logger.WriteLine("Waiting 1s for Vx connection to complete");
                        // Connect() raises IsAvailableChanged. The pause gives the studio
                        // connection time to settle before the handset is told that login
                        // succeeded.
                        Connect();
                        Thread.Sleep(1000);
                        SendCommandToVset("ack cc logged = TRUE");
                        break;
                    case "pong":
                        break;
                    default:
                        logger.WriteLine("Unknown command - {0}", command);
                        break;
                }

                if (command.StartsWith("select studio"))
                {
                    logger.WriteWarning("vset has changed studio. Not handled");
                }

                // Removes the first $trxi token up to the next space. Example: "a $trxi=5 b" gives
                // updateCommand "$trxi=5 b", cmd "$trxi=5", and a result of "a  b".
                if (!String.IsNullOrEmpty(dataReceived) && dataReceived.Contains("$trxi="))
                {
                    string updateCommand = dataReceived.Substring(dataReceived.IndexOf("$trxi"));
                    string cmd = updateCommand.Contains(" ") ? updateCommand.Split(' ').First().Trim() : updateCommand;
                    dataReceived = dataReceived.Replace(cmd, "");
                }
            }
            catch (Exception e)
            {
                logger.WriteError("Error processing vset command {0} error: {1}", command, e.ToString());
            }

            if (!string.IsNullOrEmpty(dataReceived))
            {
                // Collapses doubled empty brackets in the reply.
                dataReceived = dataReceived.Replace("[[]]", "[]");
            }
            return dataReceived;
        }

        #region IDisposable Implementation

        /// <summary>
        /// Hides the base Dispose. A call made through a VoiceDevice reference still reaches the
        /// override below, because Dispose(bool) is virtual.
        /// </summary>
        public new void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        // Dispose(bool disposing) executes in two distinct scenarios.
        // If disposing equals true, the method has been called directly
        // or indirectly by a user's code. Managed and unmanaged resources
        // can be disposed.

        // If disposing equals false, the method has been called by the
        // runtime from inside the finalizer and you should not reference
        // other objects. Only unmanaged resources can be disposed.
        public override void Dispose(bool disposing)
        {
            // This class keeps its own _disposed flag and does not call base.Dispose(bool), so all
            // cleanup for the studio happens here.
            if (!this._disposed)
            {
                if (disposing)
                {
                    _keepAliveTimer?.Stop();
                    if (Studio != null)
                    {
                        // The studio is disposed here after two of its handlers are removed, while
                        // the vset client's handlers are removed before it is closed.
                        Studio.OnDataReceived -= Studio_OnDataReceived;
                        Studio.OnLineStateChanged -= Studio_OnLineStateChanged;
                        Studio.Dispose();
                    }
                    _vSetClient.Data -= new BinaryClientSimple.DataEventHandler(_vSetClient_Data);
                    _vSetClient.Disconnected -= new BinaryClientSimple.DisconnectedEventHandler(_vSetClient_Disconnected);
                    _vSetClient.Close();
                    _vsetTelnet?.Dispose();
                    // Raises IsAvailableChanged with a null sender, as AvailabilityChanged does
                    // for any unavailable state.
                    AvailabilityChanged(false);
                }

                // Note that this is not thread safe.
                // Another thread could start disposing the object after the managed 
                // resources are disposed, but before the disposed flag is set to true.
                // If thread safety is necessary, it must be implemented by the client.
            }
            _disposed = true;
        }
        #endregion
    }
}
