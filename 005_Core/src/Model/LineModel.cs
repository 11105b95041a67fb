using System;

namespace Core.Model
{
    /// <summary>
    /// This is one line position on the phone system. The second constructor maps the system's line
    /// state and direction strings onto client values.
    /// </summary>
    public class LineModel
    {
        private LineModelState _state;

        public int Position { get; set; }

        public LineModelState State
        {
            get { return _state; }
            set
            {
                // LastStateChange moves only on a real change, so setting the same state again
                // keeps the original timestamp.
                if (_state != value)
                {
                    LastStateChange = DateTime.Now;
                }
                _state = value;
            }
        }

        public DateTime LastStateChange;

        public DateTime? CallAnswered;

        public String RemoteNumber { get; set; }

        public String LineExtension { get; set; }

        public int HybridPosition { get; set; }

        public CallDetailsModel CallDetails { get; set; }

        public Boolean OnAirNext { get; set; }

        public Boolean Locked { get; set; }

        public CallLogModel CallLog { get; set; }

        public CallDirection Direction { get; set; }

        public CallerStatsModel CallerStats { get; set; }

        public Boolean FixedFaderLine { get; set; }

        private BrabevexModel _brabevexModel;

        public LineModel()
        {
            
        }

        /// <summary>
        /// Updates a line using the vx lineState
        /// </summary>
        /// <param name="brabevexModel"></param>
        /// <param name="position"></param>
        /// <param name="vxLineState"></param>
        /// <param name="number"></param>
        /// <param name="hybridPosition"></param>
        /// <param name="lineExtension"></param>
        /// <param name="callDetails"></param>
        /// <param name="lineName"></param>
        /// <param name="directionStr"></param>
        /// <param name="ownerIP"></param>
        public LineModel(BrabevexModel brabevexModel, int position, VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState vxLineState, 
                            String number, int hybridPosition, String lineExtension, CallDetailsModel callDetails, String lineName, String directionStr, string ownerIP)
        {
            CallLog = new CallLogModel();
            _brabevexModel = brabevexModel;
            Position = position;
            if (String.IsNullOrEmpty(number))
                number = "";
            // A literal "NULL" from the phone system is treated as no number, the same as null or
            // empty.
            RemoteNumber = number.CompareTo("NULL") == 0 ? "" : number;
            HybridPosition = hybridPosition;
            LineExtension = lineExtension;
            CallDetails = callDetails;
            Locked = false;

            switch (vxLineState)
            {
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.IDLE:
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.NONE:
                    State = LineModelState.Idle;
                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.RINGING_IN:
                    State = LineModelState.RingingIn;
                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_HOLD:
                    State = LineModelState.Held;
                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_AIR:
                    State = LineModelState.OnAir; //my line
                    CallLog.OnAir = true;
                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.USED_EW: //active in use elsewhere
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.SEIZED_EW: //seized for a call elsewhere
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_HANDSET_EW: //on a handset elsewhere
                    VelroTo.Common.Log.General.WriteVerbose("state '{0}' with number {1} on line position {2}", vxLineState.ToString(), number, position);

                    // Only a Vx system can tell whose line it is. A line whose owner IP matches
                    // this client's IP is OnAir, and any other owner IP is Busy.
                    if ( brabevexModel.SystemType == Core.Brabevex.BrabevexSystemType.Vx )
                    {
                        // ownerIP must not be null here, or CompareTo throws.
                        State = ownerIP.CompareTo(_brabevexModel.Settings.MyIPAddress.ToString()) == 0 ? LineModelState.OnAir : LineModelState.Busy;
                    }
                    else
                    {
                        State = LineModelState.Active;
                        VelroTo.Common.Log.General.WriteVerbose("Setting line to active as only vx can determine if in use elsewhere. owner_ip={0}", ownerIP);
                    }

                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.SEIZED:
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_HANDSET://on a handset of this studio
                    State = LineModelState.Active;
                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_HOLD_READY:
                    State = LineModelState.Screened;
                    break;
                // Locked maps to OnAir with the lock flag set. HybridModel.ConferenceMode depends
                // on this flag.
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_AIR_LOCKED: //another studio has locked a line for onair - can be same phone as on air 
                    State = LineModelState.OnAir;
                    Locked = true;
                    break;
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.BUSY: //receiving party is busy
                case VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState.ON_AIR_BUSY:
                    State = LineModelState.Busy;
                    break;
                default:
                    var errorMsg = String.Format("No line state for vx state of '{0}' with number {1} on line position {2}", vxLineState.ToString(), number, position);
                    VelroTo.Common.Log.General.WriteWarning(errorMsg);
                    // An unmapped state throws, so no LineModel is built for it and the caller has
                    // to handle the exception.
                    throw new ApplicationException(errorMsg);
            }
            OnAirNext = false;

            switch (directionStr)
            {
                case "NONE":
                    Direction = CallDirection.None;
                    break;
                case "INCOMING":
                    Direction = CallDirection.Incoming;
                    break;
                case "OUTGOING":
                    Direction = CallDirection.Outgoing;
                    break;
                default:
                    // An unknown direction string becomes None with a warning instead of throwing.
                    Direction = CallDirection.None;
                    VelroTo.Common.Log.General.WriteWarning("No call direction for '{0}' with number {1} on line position {2}", directionStr, number, position);
                    break;
            }

            CallerStats = new CallerStatsModel();

            // Positions 1 to NumberOfFixedStudioHybridChannels are fixed faders. A position of 0
            // or below is never fixed.
            FixedFaderLine = ( HybridPosition > 0 && HybridPosition <= _brabevexModel.NumberOfFixedStudioHybridChannels );
        }


        public void TakeOnAirSelectedHybrid()
        {
            _brabevexModel.TakeOnAir(this);
        }

        public void TakeOnAir(int hybridPosition)
        {
            // Fixed fader lines use a separate on-air call from the other lines.
            if (FixedFaderLine)
                _brabevexModel.TakeFixedOnAir(this, hybridPosition);
            else
            _brabevexModel.TakeOnAir(this, hybridPosition);
        }
        /// <summary>
        /// Takes the call 'off air' and puts it on hold
        /// This works for calls dialed in via vset and the usb headset
        /// </summary>
        public void PlaceOnHold()
        {
            // An Active line belongs to the local handset, so it is held through the USB headset
            // or the VSet. Only one of the two is used, and the headset setting decides which. Any
            // other state asks the phone system to hold the line.
            if (State == LineModelState.Active)
            {
                if (_brabevexModel.USBHeadsetEnabled)
                {
                    if( _brabevexModel.USBHeadset != null )
                    _brabevexModel.USBHeadset.Hold();
                }
                else if( _brabevexModel.VSet != null )
                {
                    _brabevexModel.VSet.Hold();
                }
            }
            else
            {
                _brabevexModel.PlaceOnHold(this);
            }
        }

        /// <summary>
        /// Saves the current call details info to the brabevex. 
        /// </summary>
        public void SaveCallDetails()
        {
            _brabevexModel.SetLineDetails(Position, CallDetails);
        }

        /// <summary>
        /// Checks if the client has vset available
        /// </summary>
        /// <returns>True or false if the vset is available (vset is not in use and the server is not already using it)</returns>
        public Boolean VsetAvailable()
        {
            Boolean result = false;
            if (_brabevexModel.VSet != null && !_brabevexModel.USBHeadsetEnabled)
            {
                result = _brabevexModel.VSet.IsAvailable;
            }
            return result;
        }

        /// <summary>
        /// Request to take over the vset control
        /// 
        /// this should be checked with VsetAvailable first 
        /// </summary>
        public void VsetTakeLine()
        {
            if (VsetAvailable())
            {
                _brabevexModel.VSet.TakeLine(this);
            }
        }

        /// <summary>
        /// Request to take over the USB headset control
        /// 
        /// this should be checked with USBheadsetAvailable first
        /// </summary>
        public void USBHHeadsetTakeLine()
        {
            if (USBheadsetAvailable() == true)
            {
                _brabevexModel.USBHeadset.TakeLine(this);
            }
        }

        /// <summary>
        /// Checks if the USB headset is available
        /// </summary>
        /// <returns>True if the headset is permitted by the client configuration and not in use by someone else. False otherwise</returns>
        public Boolean USBheadsetAvailable()
        {
            Boolean result = false;
            if (_brabevexModel.USBHeadset != null && _brabevexModel.USBHeadsetEnabled)
            {
                result = _brabevexModel.USBHeadset.IsAvailable;
            }
            return result;
        }

        /// <summary>
        /// Uses VSET or USBHeadset to drop the line (if in use)
        /// </summary>
        public void Drop()
        {
            if (State == LineModelState.Active)
            {
                if (_brabevexModel.USBHeadsetEnabled)
                {
                    if (_brabevexModel.USBHeadset != null)
                        _brabevexModel.USBHeadset.Drop();
                }
                else if (_brabevexModel.VSet != null)
                {
                   _brabevexModel.VSet.Drop();
                }
            }
        }

        /// <summary>
        /// Sets the lock on the line or unlocks it depending on the parameter
        /// </summary>
        /// <param name="lockLine">True = lock the line, False to unlock it</param>
        public void Lock(Boolean lockLine)
        {
            // Lock and unlock are ignored unless the line is OnAir.
            if (State == LineModelState.OnAir)
            {
                if ( lockLine )
                    _brabevexModel.LockLine(this);
                else
                    _brabevexModel.UnlockLine( this ); 
            }
        }
    }
}
