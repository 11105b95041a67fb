using VelroTo.VX;
using System;
using System.Collections.Generic;
using System.Net;
using Core.Model;
using VelroTo.Common;

namespace Core.Brabevex
{
    /// <summary>
    /// Base for a desk set or headset bound to one studio on the phone system. It relays line
    /// commands and keeps AssociatedLines in step with line state events.
    /// </summary>
    public abstract class VoiceDevice : IDisposable
    {
        public SwitchLog logger;
        /// <summary>
        /// Keyed by LineModel.Position. At most one entry per position is added, and Hold, Screen
        /// and Drop act on every entry.
        /// </summary>
        public List<LineModel> AssociatedLines = new List<LineModel>();
        /// <summary>
        /// Sent as the audio destination when dialling or taking a line, so call audio is routed to
        /// this device's address.
        /// </summary>
        public IPAddress ReceiveAudioIP;
        public VxStudio Studio { get; set; }
        public ConnectionInfo ConnectionDetails { get; set; }
        public bool IsAvailable { get; set; }
        public event EventHandler IsAvailableChanged;

        #region Tally related

        private BrabevexModel _brabevexModel;
        private string _soundCardIn = "";
        private string _soundCardOut = "";

        private bool _disposed;

        #endregion Tally related

        public VoiceDevice(ConnectionInfo connectionDetails, int studioID, IPAddress receiveAudioIP, bool USBDevice, BrabevexModel brabevexModel)
        {
            // The log label only tells the two device kinds apart.
            logger = USBDevice ? new SwitchLog("USB Headset") : new SwitchLog("VSET");
            ConnectionDetails = connectionDetails;
            ReceiveAudioIP = receiveAudioIP;
            _brabevexModel = brabevexModel;

            Studio = new VxStudio(ConnectionDetails.IPAddress, ConnectionDetails.User, ConnectionDetails.Pass, studioID, "desc", TimeSpan.FromSeconds(5));
            // The handlers are virtual, so subclass overrides receive these events from the moment
            // of construction.
            Studio.OnLineStateChanged += Studio_OnLineStateChanged;
            Studio.OnDataReceived += Studio_OnDataReceived;
            Studio.OnConnectionStateChanged += Studio_OnConnectionStateChanged;
            Studio.OnCommentChanged += Studio_OnCommentChanged;
        }

        public bool Connect()
        {
            // Raises IsAvailableChanged whatever the outcome, so subscribers learn of a failed
            // connect as well.
            AvailabilityChanged(Studio.Connect());
            return IsAvailable;
        }

        protected void AvailabilityChanged(bool IsAvailable)
        {
            this.IsAvailable = IsAvailable;

            EventHandler handler = IsAvailableChanged;
            if (handler != null)
            {
                // Subscribers get this device as sender when it becomes available, and a null
                // sender when it becomes unavailable.
                if (IsAvailable)
                    handler(this, EventArgs.Empty);
                else
                    handler(null, EventArgs.Empty);
            }
        }

        public virtual void Studio_OnCommentChanged(object sender, VxStudioLineCommentChangedEventArgs e)
        {
            logger.WriteVerbose("Brabevex studio OnCommentChanged: " + e.ToString());
        }

        public virtual void Studio_OnConnectionStateChanged(object sender, EventArgs e)
        {
            var vevb = sender as VxStudio;

            logger.WriteVerbose("Brabevex studio Connected: " + vevb.IsConnected.ToString());
        }

        public virtual void Studio_OnDataReceived(object sender, VxTcpClientDataRecievedEventArgs e)
        {
            // Keep-alive replies are matched exactly and left out of the log so they don't flood
            // it.
            if (e.Data.CompareTo("pong cc") != 0)
            {
                // Logged text is capped at 2000 characters.
                string sData = e.Data.Length > 2000 ? e.Data.Substring(0, 2000) : e.Data;

                logger.WriteVerbose("Brabevex studio OnDataReceived: " + sData);
            }
        }

        /// <summary>
        /// This method handles line state change events received from the studio object (connected to Vx or Axia system).
        /// This is an open line event so that child classes (i.e., VsetDevice and AxiaDevice) can use this.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public virtual void Studio_OnLineStateChanged(object sender, VxStudioLineStateChangedEventArgs e)
        {
            logger.WriteVerbose("Brabevex studio Line change {0} ", new { e.Line, e.LineState, e.CallState, e.Direction, e.Remote });
            
            // A line is tracked only while it is Active with a Busy or Ringing call. Any
            // non-Active state untracks it. Active with any other call state leaves the list
            // unchanged.
            if ((e.LineState == VxStudioLineStateChangedEventArgs.VxLineState.ON_HANDSET) && (e.CallState == VxStudioLineStateChangedEventArgs.VxCallState.ESTABLISHED || e.CallState == VxStudioLineStateChangedEventArgs.VxCallState.RINGING_OUT))
            {
                LineModel newLine = new LineModel(_brabevexModel, e.Line, e.LineState, GetPhoneNumber(e.Remote), e.Hybrid, "", new CallDetailsModel(), "", e.Direction, e.OwnerIP);
                // A repeat event for a position already tracked is only logged, so the list never
                // holds two entries for one line.
                if (!this.AssociatedLines.Exists(l => l.Position == e.Line))
                {
                    this.AssociatedLines.Add(newLine);
                    logger.WriteLine("Adding line {0} to associated lines", e.Line);
                }
                else
                    logger.WriteWarning("Line {0} is already in the associated lines", e.Line);
            }
            else if ((e.LineState != VxStudioLineStateChangedEventArgs.VxLineState.ON_HANDSET))
            {
                if (this.AssociatedLines.RemoveAll(l => l.Position == e.Line) > 0)
                    logger.WriteLine("Removing line {0} from associated lines", e.Line);
            }
        }

        /// <summary>
        /// If the server has the capability to return the I field in the find command, we know that the remote number is in the format '[scheme]:[number]@[address]:[port]'.
        /// This will strip out just the number to use; with no scheme, the part before the '@' is the number.
        /// </summary>
        /// <param name="remote"></param>
        /// <returns></returns>
        private string GetPhoneNumber(string remote)
        {
            if (Studio.ServerCapsContainsI && !string.IsNullOrEmpty(remote) && remote.Contains("@") && remote.Contains(":"))
            {
                remote = remote.Split('@')[0];
                if (remote.Contains(":"))
                    remote = remote.Split(':')[1];
            }
            return remote;
        }

        /// <summary>
        /// Hold all associated lines
        /// </summary>
        public void Hold()
        {
            // With no associated lines, nothing is sent.
            foreach (var item in AssociatedLines)
            {
                logger.WriteLine("Holding line " + item.Position);
                Studio.HoldLine(item.Position, false);
            }
        }

        /// <summary>
        /// Screen all associated lines
        /// </summary>
        public void Screen()
        {
            foreach (var item in AssociatedLines)
            {
                logger.WriteLine("Screening line " + item.Position);
                // Screening is a hold with the flag set.
                Studio.HoldLine(item.Position, true);
            }
        }

        /// <summary>
        /// Drop all associated lines
        /// </summary>
        public void Drop()
        {
            foreach (var item in AssociatedLines)
            {
                logger.WriteLine("Dropping line " + item.Position);
                Studio.DropLine(item.Position);
            }
        }

        /// <summary>
        /// Originate a call to a number on a line, or send the first digit as DTMF if the line is active
        /// </summary>
        /// <param name="number"></param>
        /// <param name="line"></param>
        public void Dial(string number, LineModel line)
        {
            // Only Idle lines get a new call, and only Active lines get DTMF. Other states are
            // ignored without a log.
            if (line.State == LineModelState.Idle)
            {
                logger.WriteLine("Dialing {0} on line {1}", number, line.Position);
                Studio.CallLine(line.Position, number, ReceiveAudioIP.ToString());
            }
            else if (line.State == LineModelState.Active)
            {
                // Only the first character is sent. An empty number sends nothing.
                char[] digits = number.ToCharArray();
                if (digits.Length > 0)
                {
                    logger.WriteLine("Sending DTMF {0} on line {1}", digits[0], line.Position);
                    Studio.SendDTMF(line.Position, digits[0]);
                }
            }
        }

        public void TakeLine(LineModel line)
        {
            // Answering is allowed from ringing, held, screened and on-air states. Any other state
            // only logs a warning.
            if (line.State == LineModelState.RingingIn || line.State == LineModelState.Held || line.State == LineModelState.Screened || line.State == LineModelState.OnAir)
            {
                logger.WriteLine("Answering line {0} with number {1}", line.Position, line.RemoteNumber);
                Studio.TakeLine(line.Position, ReceiveAudioIP.ToString());
            }
            else
                logger.WriteWarning("Cannot answer line {0} from number {1} as state is {2}", line.Position, line.RemoteNumber, line.State.ToString());
        }

        #region IDisposable Implementation

        public void Dispose()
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
        public virtual void Dispose(bool disposing)
        {
            if (!this._disposed)
            {
                if (disposing)
                {
                    if (Studio != null)
                        Studio.Dispose();
                }

                // Note that this is not thread safe.
                // Another thread could start disposing the object after the managed 
                // resources are disposed, but before the disposed flag is set to true.
                // If thread safety is necessary, it must be implemented by the client.
            }
            // Set even on repeat calls, so a second Dispose does nothing.
            _disposed = true;
        }
        #endregion
    }
}
