using System;
using System.Linq;
using System.Windows;
using Core.Brabevex;
using System.Windows.Threading;
using Core.Model;

namespace Interface.ViewModel
{
    /// <summary>
    /// View model for one phone line. Most values are copied from the LineModel once, in the
    /// constructor. Afterwards this class refreshes only TimeInLastState, on a one-second timer.
    /// Each command also updates the parent's LinesSelectedIndex.
    /// </summary>
    public class LineVM : ViewModelBase
    {
        // Device letter offset, when scrolling hybrids
        private int _hybridOffset;
        /// <summary>
        /// Runs at ApplicationIdle priority, so a tick waits until the dispatcher has no other
        /// work. The dispatcher holds a reference to a started DispatcherTimer, so it must be
        /// stopped and unhooked in Dispose or this object stays alive.
        /// </summary>
        private DispatcherTimer _timer;
        // Showing the dial pad was from the answer button, so the number is dialled from a hybrid
        private bool _dialForHybrid;

        // There is slightly different logic depending on whether its a hybrid or not, so hold a reference to the model
        public LineModel Model;
        private AppVM _mainAppVM;

        // Position is used for the visible line position on the line stack panel
        public int Position
        {
            get { return (int)GetValue(PositionProperty); }
            set { SetValue(PositionProperty, value); }
        }
        public static readonly DependencyProperty PositionProperty =
        DependencyProperty.Register("Position", typeof(int), typeof(LineVM), new PropertyMetadata(0));

        public string State
        {
            get { return (string)GetValue(StateProperty); }
            set { SetValue(StateProperty, value); }
        }
        public static readonly DependencyProperty StateProperty =
        DependencyProperty.Register("State", typeof(string), typeof(LineVM), new PropertyMetadata(""));

        public string RemoteNumber
        {
            get { return (string)GetValue(RemoteNumberProperty); }
            set { SetValue(RemoteNumberProperty, value); }
        }
        public static readonly DependencyProperty RemoteNumberProperty =
        DependencyProperty.Register("RemoteNumber", typeof(string), typeof(LineVM), new PropertyMetadata(""));

        public string LineExtension
        {
            get { return (string)GetValue(LineExtensionProperty); }
            set { SetValue(LineExtensionProperty, value); }
        }
        public static readonly DependencyProperty LineExtensionProperty =
        DependencyProperty.Register("LineExtension", typeof(string), typeof(LineVM), new PropertyMetadata(""));

        public string LineName
        {
            get { return (string)GetValue(LineNameProperty); }
            set { SetValue(LineNameProperty, value); }
        }
        public static readonly DependencyProperty LineNameProperty =
        DependencyProperty.Register("LineName", typeof(string), typeof(LineVM), new PropertyMetadata(""));

        public CallDetailsVM CallDetails
        {
            get { return (CallDetailsVM)GetValue(CallDetailsProperty); }
            set { SetValue(CallDetailsProperty, value); }
        }
        public static readonly DependencyProperty CallDetailsProperty =
        DependencyProperty.Register("CallDetails", typeof(CallDetailsVM), typeof(LineVM));

        public bool OnAirNext
        {
            get { return (bool)GetValue(OnAirNextProperty); }
            set { SetValue(OnAirNextProperty, value); }
        }
        public static readonly DependencyProperty OnAirNextProperty =
        DependencyProperty.Register("OnAirNext", typeof(bool), typeof(LineVM), new PropertyMetadata(false));

        public bool Locked
        {
            get { return (bool)GetValue(LockedProperty); }
            set { SetValue(LockedProperty, value); }
        }
        public static readonly DependencyProperty LockedProperty =
        DependencyProperty.Register("Locked", typeof(bool), typeof(LineVM), new PropertyMetadata(false));

        public string TimeInLastState
        {
            get { return (string)GetValue(TimeInLastStateProperty); }
            set { SetValue(TimeInLastStateProperty, value); }
        }
        public static readonly DependencyProperty TimeInLastStateProperty =
        DependencyProperty.Register("TimeInLastState", typeof(string), typeof(LineVM), new PropertyMetadata(""));

        public DialPadVM DialPad
        {
            get { return (DialPadVM)GetValue(DialPadProperty); }
            set { SetValue(DialPadProperty, value); }
        }
        public static readonly DependencyProperty DialPadProperty =
        DependencyProperty.Register("DialPad", typeof(DialPadVM), typeof(LineVM));

        public bool VsetAvailable
        {
            get { return (bool)GetValue(VsetAvailableProperty); }
            set { SetValue(VsetAvailableProperty, value); }
        }
        public static readonly DependencyProperty VsetAvailableProperty =
        DependencyProperty.Register("VsetAvailable", typeof(bool), typeof(LineVM), new PropertyMetadata(false));

        public MvvmCommand AnswerOnAirCommand
        {
            get { return (MvvmCommand)GetValue(AnswerOnAirCommandProperty); }
            set { SetValue(AnswerOnAirCommandProperty, value); }
        }
        public static readonly DependencyProperty AnswerOnAirCommandProperty =
        DependencyProperty.Register("AnswerOnAirCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand PlaceOnHoldCommand
        {
            get { return (MvvmCommand)GetValue(PlaceOnHoldCommandProperty); }
            set { SetValue(PlaceOnHoldCommandProperty, value); }
        }
        public static readonly DependencyProperty PlaceOnHoldCommandProperty =
        DependencyProperty.Register("PlaceOnHoldCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand VsetCommand
        {
            get { return (MvvmCommand)GetValue(VsetCommandProperty); }
            set { SetValue(VsetCommandProperty, value); }
        }
        public static readonly DependencyProperty VsetCommandProperty =
        DependencyProperty.Register("VsetCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand USBHeadsetCommand
        {
            get { return (MvvmCommand)GetValue(USBHeadsetCommandProperty); }
            set { SetValue(USBHeadsetCommandProperty, value); }
        }
        public static readonly DependencyProperty USBHeadsetCommandProperty =
        DependencyProperty.Register("USBHeadsetCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand DialCommand
        {
            get { return (MvvmCommand)GetValue(DialCommandProperty); }
            set { SetValue(DialCommandProperty, value); }
        }
        public static readonly DependencyProperty DialCommandProperty =
        DependencyProperty.Register("DialCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand DropCommand
        {
            get { return (MvvmCommand)GetValue(DropCommandProperty); }
            set { SetValue(DropCommandProperty, value); }
        }
        public static readonly DependencyProperty DropCommandProperty =
        DependencyProperty.Register("DropCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand AnswerOnAirToFixedCommand
        {
            get { return (MvvmCommand)GetValue(AnswerOnAirToFixedCommandProperty); }
            set { SetValue(AnswerOnAirToFixedCommandProperty, value); }
        }
        public static readonly DependencyProperty AnswerOnAirToFixedCommandProperty =
        DependencyProperty.Register("AnswerOnAirToFixedCommand", typeof(MvvmCommand), typeof(LineVM));

        public MvvmCommand LockCommand
        {
            get { return (MvvmCommand)GetValue(LockCommandProperty); }
            set { SetValue(LockCommandProperty, value); }
        }
        public static readonly DependencyProperty LockCommandProperty =
        DependencyProperty.Register("LockCommand", typeof(MvvmCommand), typeof(LineVM));

        /// <summary>
        /// There are ten letters, so after the offset only hybrid slots 1 to 10 get a letter. Any
        /// other result shows "?".
        /// </summary>
        private string[] _abc = new string[] { "A", "B", "C", "D", "E", "F", "G", "H", "I", "J" };
        /// <summary>
        /// One-based slot used by AnswerOnAirToFixedCommand and FixedHybridLetter; 1 maps to "A".
        /// </summary>
        public int FixedHybridPosition = 1;

        /// <summary>
        /// Example: HybridPosition 5 with offset 2 gives index 2, so "C". Fixed fader lines skip
        /// the offset and show "F" plus the raw position, e.g. "F3".
        /// </summary>
        public string OnDeviceLetter
        {
            get
            {
                // We dont get letters for non hybrids
                if (Model == null)
                {
                    return "";
                }
                // Fixed Faders
                if (FixedFaderLine)
                {
                    return "F" + Model.HybridPosition;
                }

                if (Model.HybridPosition == 0)
                {
                    //Standard Hybrids with a 0 have no remote yet, so show no character
                    return "";
                }
                else
                {
                    // Convert the hybrid position in a letter, factoring in the offset so as the hybrids scroll we get the correct letter
                    var charPos = Model.HybridPosition - 1 - _hybridOffset;
                    if (charPos >= 0 && charPos < _abc.Length)
                    {
                        return _abc[charPos];
                    }
                    else
                    {
                        // If we end up with a position that causes us to stick out of the array, just default to an unknown character
                        VelroTo.Common.Log.General.WriteWarning($"Cannot assign device letter pos: {Model.HybridPosition} offset: {_hybridOffset}");
                        return "?";
                    }
                }
            }
        }
        /// <summary>
        /// Unlike OnDeviceLetter, the scroll offset is not applied here. FixedHybridPosition 1
        /// gives "A", 10 gives "J", and 0 or 11 give "?".
        /// </summary>
        public string FixedHybridLetter
        {
            get
            {
                // Fixed Faders
                if (FixedFaderLine)
                {
                    return "F" + Model.HybridPosition;
                }

                var charPos = FixedHybridPosition - 1;
                if (charPos >= 0 && charPos < _abc.Length)
                {
                    return _abc[charPos];
                }
                else
                {
                    // If we end up with a position that causes us to stick out of the array, just default to an unknown character
                    VelroTo.Common.Log.General.WriteWarning($"Cannot assign hybrid letter pos: {Model.HybridPosition} offset: {_hybridOffset}");
                    return "?";
                }
            }
        }

        public string CallerStatsLastCall
        {
            get { return (string)GetValue(CallerStatsLastCallProperty); }
            set { SetValue(CallerStatsLastCallProperty, value); }
        }
        public static readonly DependencyProperty CallerStatsLastCallProperty =
        DependencyProperty.Register("CallerStatsLastCall", typeof(string), typeof(LineVM), new PropertyMetadata(""));

        public int CallerStatsTotalCalls
        {
            get { return (int)GetValue(CallerStatsTotalCallsProperty); }
            set { SetValue(CallerStatsTotalCallsProperty, value); }
        }
        public static readonly DependencyProperty CallerStatsTotalCallsProperty =
        DependencyProperty.Register("CallerStatsTotalCalls", typeof(int), typeof(LineVM), new PropertyMetadata(0));

        public int CallerStatsLast7Days
        {
            get { return (int)GetValue(CallerStatsLast7DaysProperty); }
            set { SetValue(CallerStatsLast7DaysProperty, value); }
        }
        public static readonly DependencyProperty CallerStatsLast7DaysProperty =
        DependencyProperty.Register("CallerStatsLast7Days", typeof(int), typeof(LineVM), new PropertyMetadata(0));

        public bool FixedFaderLine
        {
            get { return (bool)GetValue(FixedFaderLineProperty); }
            set { SetValue(FixedFaderLineProperty, value); }
        }
        public static readonly DependencyProperty FixedFaderLineProperty =
        DependencyProperty.Register("FixedFaderLine", typeof(bool), typeof(LineVM), new PropertyMetadata(false));



        /// <summary>
        /// Leaves Model null, so OnDeviceLetter returns "". No commands, dial pad or timer are
        /// created.
        /// </summary>
        public LineVM()
        {
        }

        /// <summary>
        /// hybridOffset is set only here. For OnDeviceLetter to reflect a different offset, a new
        /// LineVM is needed.
        /// </summary>
        public LineVM(LineModel model, int hybridOffset, AppVM mainAppVM)
        {
            Model = model;
            _mainAppVM = mainAppVM;
            Position = model.Position;
            State = model.State.ToString();
            RemoteNumber = model.RemoteNumber;
            LineExtension = model.LineExtension;
            CallDetails = new CallDetailsVM(model);
            _hybridOffset = hybridOffset;
            OnAirNext = model.OnAirNext;
            Locked = model.Locked;
            // Commands must exist before the dial pad is built, because DialPadVM is handed
            // DialCommand and forwards every dial to it. Swapping these two lines would pass null.
            SetupCommands();
            DialPad = new DialPadVM(DialCommand);
            // False when no VSet exists, as well as when it reports unavailable.
            VsetAvailable = _mainAppVM.mainModel.BrabevexModel.VSet?.IsAvailable == true;

            // Stats are filled only when there has been a call, and LastCall is expected to have a
            // value whenever TotalCalls is above zero. Otherwise the defaults "", 0 and 0 stay.
            // The month name follows the current culture.
            if (model.CallerStats.TotalCalls > 0)
            {
                CallerStatsLastCall = model.CallerStats.LastCall.Value.ToString("dd MMM yy HH:mm");
                CallerStatsTotalCalls = model.CallerStats.TotalCalls;
                CallerStatsLast7Days = model.CallerStats.Last7Days;
            }

            FixedFaderLine = model.FixedFaderLine;

            // Setup the timer for last state change
            UpdateTimeInLastState();
            _timer = new DispatcherTimer(DispatcherPriority.ApplicationIdle);
            _timer.Interval = TimeSpan.FromSeconds(1.0);
            _timer.Tick += _timer_Tick;
            _timer.Start();
        }

        private void _timer_Tick(object sender, EventArgs e)
        {
            UpdateTimeInLastState();
        }

        /// <summary>
        /// Idle lines keep whatever was last shown. Only minutes and seconds are formatted, so 1 h
        /// 2 min 5 s shows as 02:05.
        /// </summary>
        private void UpdateTimeInLastState()
        {
            if (Model.State != LineModelState.Idle)
            {
                TimeInLastState = DateTime.Now.Subtract(Model.LastStateChange).ToString("mm\\:ss");
            }
        }

        private void SetupCommands()
        {
            // On an idle line this toggles the dial pad and marks the next dial for a hybrid. In
            // any other state, an Active line is put on hold first and then taken on air on the
            // selected hybrid, in that order.
            AnswerOnAirCommand = new MvvmCommand(parameter =>
            {
                // When trying to go on air the line has to be selected (line is always selected for this logic)
                if (Model.State == LineModelState.Idle)
                {
                    // When idle want the user to dial a number
                    DialPad.ShowDialPad = !DialPad.ShowDialPad;
                    // Read and cleared by DialCommand. The VSet and USB headset buttons clear it
                    // too, so the last button used decides the route.
                    _dialForHybrid = true;
                }
                else
                {
                    if (Model.State == LineModelState.Active)
                    {
                        Model.PlaceOnHold();
                    }
                    Model.TakeOnAirSelectedHybrid();
                }
                // LinesSelectedIndex is zero-based while Position is one-based: Position 3 selects
                // index 2.
                _mainAppVM.LinesSelectedIndex = Position - 1;
            },
                parameter2 =>
                {
                    // Screened and Idle lines are allowed in every mode. RingingIn, Held and
                    // Active are refused in Talent mode. A locked line is never allowed.
                    var isEnabled = false;
                    // Allow transmission of a line that is ringing in, held (not Talent Mode) or Active
                    if ((Model.State == LineModelState.RingingIn && _mainAppVM.UserMode != Mode.Talent) ||
                        (Model.State == LineModelState.Held && _mainAppVM.UserMode != Mode.Talent) ||
                        Model.State == LineModelState.Screened ||
                        Model.State == LineModelState.Idle ||
                        (Model.State == LineModelState.Active && _mainAppVM.UserMode != Mode.Talent))
                    {
                        if (!Model.Locked)
                        {
                            isEnabled = true;
                        }
                    }

                    // The command passes itself as the parameter so the button state can be
                    // pushed. With any other parameter, only the return value is used.
                    var mvvm = parameter2 as MvvmCommand;
                    if (mvvm != null) mvvm.IsButtonEnabled = isEnabled;
                    return isEnabled;
                });

            // RingingIn, OnAir and Screened lines can be held even when locked; Active only when
            // unlocked. Every other state, Idle included, is refused.
            PlaceOnHoldCommand = new MvvmCommand(parameter =>
            {
                Model.PlaceOnHold();
                _mainAppVM.LinesSelectedIndex = Position - 1;
            },
                parameter2 =>
                {
                    // Can be placed on hold if its on the bridge in some fashion
                    var isEnabled = false;

                    // A locked Active line cannot be placed on hold
                    if (Model.State == LineModelState.RingingIn || Model.State == LineModelState.OnAir || Model.State == LineModelState.Screened || (Model.State == LineModelState.Active && !Model.Locked))
                    {
                        isEnabled = Model.State != LineModelState.Idle;
                    }

                    var mvvm = parameter2 as MvvmCommand;
                    if (mvvm != null) mvvm.IsButtonEnabled = isEnabled;
                    return isEnabled;
                });

            // Idle opens the pad to dial a number. Active opens it in DTMF mode so each key sends
            // a tone. The listed call states hand the line to the VSet. Any other state changes
            // nothing except the selected line.
            VsetCommand = new MvvmCommand(parameter =>
            {
                // The device that dials afterwards is chosen by UsbHeadsetMode in DialCommand, not
                // by which of the two buttons opened the pad.
                _dialForHybrid = false;
                // VSet is a voice device which can happen in multiple states
                switch (Model.State)
                {
                    case LineModelState.Idle:
                        DialPad.DTMF = false;
                        DialPad.ShowDialPad = !DialPad.ShowDialPad;
                        break;
                    case LineModelState.RingingIn:
                    case LineModelState.Held:
                    case LineModelState.OnAir:
                    case LineModelState.Screened:
                    case LineModelState.InUseElseWhere:
                        Model.VsetTakeLine();
                        break;
                    case LineModelState.Active:
                        DialPad.DTMF = true;
                        DialPad.ShowDialPad = !DialPad.ShowDialPad;
                        break;
                }
                _mainAppVM.LinesSelectedIndex = Position - 1;
            });

            // Same state rules as VsetCommand, but the line is taken by the USB headset.
            USBHeadsetCommand = new MvvmCommand(parameter =>
            {
                _dialForHybrid = false;
                // VSet is a voice device which can happen in multiple states
                switch (Model.State)
                {
                    case LineModelState.Idle:
                        DialPad.DTMF = false;
                        DialPad.ShowDialPad = !DialPad.ShowDialPad;
                        break;
                    case LineModelState.RingingIn:
                    case LineModelState.Held:
                    case LineModelState.OnAir:
                    case LineModelState.Screened:
                    case LineModelState.InUseElseWhere:
                        Model.USBHHeadsetTakeLine();
                        break;
                    case LineModelState.Active:
                        DialPad.DTMF = true;
                        DialPad.ShowDialPad = !DialPad.ShowDialPad;
                        break;
                }
                _mainAppVM.LinesSelectedIndex = Position - 1;
            },
                parameter2 =>
                {
                    // The property is null until the assignment above completes, hence the check
                    // before pushing the button state.
                    var val = Model.USBheadsetAvailable();
                    if (USBHeadsetCommand != null)
                    {
                        USBHeadsetCommand.IsButtonEnabled = val;
                    }
                    return val;
                });

            // The parameter is either a whole number or one DTMF character forwarded by the dial
            // pad. Routing order is the hybrid flag first, then USB headset mode, else the VSet.
            // The pad is closed afterwards even when no device dialled.
            DialCommand = new MvvmCommand(parameter =>
            {
                if (_dialForHybrid)
                {
                    // Dialling from PC (Hybrid): the line's own hybrid (positions count from 1, after
                    // the offset, as in OnDeviceLetter), or the selected hybrid for a line on none
                    var index = Model.HybridPosition > 0 ? Model.HybridPosition - 1 - _hybridOffset : _mainAppVM.HybridsSelectedIndex;
                    if (index >= 0 && index < _mainAppVM.Hybrids.Count)
                    {
                        var hybrid = _mainAppVM.Hybrids[index];
                        hybrid.Model.DialFromHybrid(parameter.ToString(), Model);
                    }
                    _dialForHybrid = false;
                }
                else if (_mainAppVM.UsbHeadsetMode)
                {
                    // Dialling from USB Headset
                    if (_mainAppVM.mainModel.BrabevexModel.USBHeadset != null)
                    {
                        _mainAppVM.mainModel.BrabevexModel.USBHeadset.Dial(parameter.ToString(), Model);
                    }
                }
                else
                {
                    // Dialling from Vset
                    if (_mainAppVM.mainModel.BrabevexModel.VSet != null)
                    {
                        _mainAppVM.mainModel.BrabevexModel.VSet.Dial(parameter.ToString(), Model);
                    }
                }
                DialPad.ShowDialPad = false;
                _mainAppVM.LinesSelectedIndex = Position - 1;
            },
                parameter2 =>
                {
                    // Dialling is offered only while the line is idle.
                    bool enabled = Model.State == LineModelState.Idle;
                    var mvvm = parameter2 as MvvmCommand;
                    if (mvvm != null) mvvm.IsButtonEnabled = enabled;
                    return enabled;
                });

            // Only Active and RingingOut lines can be dropped. Unlike the other commands, no button
            // state is pushed here.
            DropCommand = new MvvmCommand(parameter =>
            {
                Model.Drop();
            },
               parameter2 =>
               {
                    // Can only drop if the line is already on the bridge
                    var enabled = Model.State == LineModelState.Active || Model.State == LineModelState.RingingOut;
                   return enabled;
               });

            // Works like AnswerOnAirCommand but targets FixedHybridPosition. Idle is not accepted,
            // so there is no dial pad path.
            AnswerOnAirToFixedCommand = new MvvmCommand(parameter =>
            {
                // When trying to go on air the line has to be selected (line is always selected for this logic)
                if (Model.State == LineModelState.Active)
                {
                    Model.PlaceOnHold();
                }
                
                Model.TakeOnAir(FixedHybridPosition);
                _mainAppVM.LinesSelectedIndex = Position - 1;
            },
                parameter2 =>
                {
                    var isEnabled = false;

                    // Allow transmission of a line that is ringing in, held (not Talent Mode) or Active
                    if ((Model.State == LineModelState.RingingIn && _mainAppVM.UserMode != Mode.Talent) ||
                        (Model.State == LineModelState.Held && _mainAppVM.UserMode != Mode.Talent) ||
                        Model.State == LineModelState.Screened ||
                        (Model.State == LineModelState.Active && _mainAppVM.UserMode != Mode.Talent))
                    {
                        if (!Model.Locked)
                        {
                            isEnabled = true;
                        }
                    }

                    var mvvm = parameter2 as MvvmCommand;
                    if (mvvm != null) mvvm.IsButtonEnabled = isEnabled;
                    return isEnabled;
                });

            // Toggles the lock; offered only while the line is on air.
            LockCommand = new MvvmCommand(parameter =>
                {
                    Model.Lock(!Model.Locked);
                    _mainAppVM.LinesSelectedIndex = Position - 1;
                },
                parameter2 =>
                {
                    var val = Model.State == LineModelState.OnAir;
                    var mvvm = parameter2 as MvvmCommand;
                    if (mvvm != null) mvvm.IsButtonEnabled = val;
                    return val;
                });

            EvaluateButtonCanExecutes();
        }

        /// <summary>
        /// Only the VSet and USB headset commands are re-evaluated here.
        /// </summary>
        public void EvaluateButtonCanExecutes()
        {
            VsetCommand.EvaluateCanExecute();
            USBHeadsetCommand.EvaluateCanExecute();
        }

        /// <summary>
        /// State is set to Idle first. The timer is stopped and its handler removed so the
        /// dispatcher releases this object.
        /// </summary>
        public override void Dispose()
        {
            State = "Idle";
            if (CallDetails != null)
            {
                CallDetails.Dispose();
            }
            if (_timer != null)
            {
                _timer.Stop();
                _timer.Tick -= _timer_Tick;
                _timer = null;
            }
            if (VsetCommand != null)
            {
                VsetCommand.Dispose();
            }
            if (USBHeadsetCommand != null)
            {
                USBHeadsetCommand.Dispose();
            }
            base.Dispose();
        }
    }
}
