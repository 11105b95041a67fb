/*
 * Exposes one hybrid model to WPF bindings as dependency properties and commands, so the view
 * reads state and sends actions back to the model. The constructor copies the model's state
 * through UpdateModel, then builds the commands, then creates the dial pad around DialCommand. The
 * commands call into the model, and their can-execute checks read ConferenceMode, Recording,
 * AllowManualRecording and the model's State. The conference and dump toggles switch each other
 * off, so both are never left on together. Only Recording follows the model afterwards, through
 * its RecordingChanged event. Dispose removes that handler and disposes the dial pad and commands.
 */
using Core.Model;
using System;
using System.Linq;
using System.Windows;
namespace Interface.ViewModel
{


    /// <summary>
    /// GetValue, SetValue and Dispatcher are used directly, so ViewModelBase must derive from
    /// DependencyObject and every property write below must happen on the dispatcher thread.
    /// </summary>
    public class HybridVM : ViewModelBase
    {
        private AppVM _appVM;

        #region Properties

        /// <summary>
        /// Maps the 1-based display order to a letter: 1 gives "A" and 4 gives "D". Any order
        /// outside 1 to 4 throws IndexOutOfRangeException when this is read.
        /// </summary>
        public String DisplayPosition { get { return _abc[_displayOrder -1]; } }

        /// <summary>
        /// Within this class the value is only copied from the model in UpdateModel, so it is a
        /// snapshot taken at the last update.
        /// </summary>
        public HybridModelState State { 
            get	{ return (HybridModelState)GetValue(StateProperty); }
            set	{ SetValue(StateProperty, value); }
        }
        public static readonly DependencyProperty StateProperty = DependencyProperty.Register("State", typeof(HybridModelState), typeof(HybridVM));

        /// <summary>
        /// Starts as the model's value, then HybridConferenceModeCommand toggles it; Hold and Drop
        /// are disabled while it is true.
        /// </summary>
        public bool ConferenceMode { get { return (bool)GetValue(ConferenceModeProperty); } set { SetValue(ConferenceModeProperty, value); } }
        public static readonly DependencyProperty ConferenceModeProperty = DependencyProperty.Register("ConferenceMode", typeof(bool), typeof(HybridVM), new PropertyMetadata(false));

        public bool DumpMode { get { return (bool)GetValue(DumpModeProperty); } set { SetValue(DumpModeProperty, value); } }
        public static readonly DependencyProperty DumpModeProperty = DependencyProperty.Register("DumpMode", typeof(bool), typeof(HybridVM), new PropertyMetadata(false));

        public string CallerName { get { return (string)GetValue(CallerNameProperty); } set { SetValue(CallerNameProperty, value); } }
        public static readonly DependencyProperty CallerNameProperty = DependencyProperty.Register("CallerName", typeof(string), typeof(HybridVM), new PropertyMetadata(""));

        public string CallerLocation { get { return (string)GetValue(CallerLocationProperty); } set { SetValue(CallerLocationProperty, value); } }
        public static readonly DependencyProperty CallerLocationProperty = DependencyProperty.Register("CallerLocation", typeof(string), typeof(HybridVM), new PropertyMetadata(""));

        /// <summary>
        /// There is no Hybrid ForeModel this ref is to Background's model which tells us everything we need
        /// </summary>
        public HybridModel Model { get; set; }

        /// <summary>
        /// Created only by the three-argument constructor, so it stays null after the parameterless
        /// one.
        /// </summary>
        public DialPadVM DialPad { get { return (DialPadVM)GetValue(DialPadProperty); } set { SetValue(DialPadProperty, value); } }
        public static readonly DependencyProperty DialPadProperty = DependencyProperty.Register("DialPad", typeof(DialPadVM), typeof(HybridVM));

        public bool IsSelected { get { return (bool)GetValue(IsSelectedProperty); } set { SetValue(IsSelectedProperty, value); } }
        public static readonly DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(HybridVM), new PropertyMetadata(false) );

        public bool Recording { get { return (bool)GetValue(RecordingProperty); } set { SetValue(RecordingProperty, value); } }
        public static readonly DependencyProperty RecordingProperty = DependencyProperty.Register("Recording", typeof(bool), typeof(HybridVM), new PropertyMetadata(false));

        /// <summary>
        /// Set in UpdateModel from the model's AllowRecording and read by StartRecordingCommand's
        /// can-execute.
        /// </summary>
        public bool AllowManualRecording { get { return (bool)GetValue(AllowManualRecordingProperty); } set { SetValue(AllowManualRecordingProperty, value); } }
        public static readonly DependencyProperty AllowManualRecordingProperty = DependencyProperty.Register("AllowManualRecording", typeof(bool), typeof(HybridVM), new PropertyMetadata(false));

		/// <summary>
		/// Commands are dependency properties, so a binding picks them up once SetupCommands
		/// assigns them after construction.
		/// </summary>
		public MvvmCommand HybridHoldCommand { get { return (MvvmCommand)GetValue(HybridHoldCommandProperty); } set { SetValue(HybridHoldCommandProperty, value); } }
		public static readonly DependencyProperty HybridHoldCommandProperty = DependencyProperty.Register("HybridHoldCommand", typeof(MvvmCommand), typeof(HybridVM));

		public MvvmCommand HybridDropCommand { get { return (MvvmCommand)GetValue(HybridDropCommandProperty); } set { SetValue(HybridDropCommandProperty, value); } }
		public static readonly DependencyProperty HybridDropCommandProperty = DependencyProperty.Register("HybridDropCommand", typeof(MvvmCommand), typeof(HybridVM));

		public MvvmCommand HybridConferenceModeCommand { get { return (MvvmCommand)GetValue(HybridConferenceModeCommandProperty); } set { SetValue(HybridConferenceModeCommandProperty, value); } }
		public static readonly DependencyProperty HybridConferenceModeCommandProperty = DependencyProperty.Register("HybridConferenceModeCommand", typeof(MvvmCommand), typeof(HybridVM));

		public MvvmCommand HybridDumpModeCommand { get { return (MvvmCommand)GetValue(HybridDumpModeCommandProperty); } set { SetValue(HybridDumpModeCommandProperty, value); } }
		public static readonly DependencyProperty HybridDumpModeCommandProperty = DependencyProperty.Register("HybridDumpModeCommand", typeof(MvvmCommand), typeof(HybridVM));

		public MvvmCommand HybridShowDialPadCommand { get { return (MvvmCommand)GetValue(HybridShowDialPadCommandProperty); } set { SetValue(HybridShowDialPadCommandProperty, value); } }
		public static readonly DependencyProperty HybridShowDialPadCommandProperty = DependencyProperty.Register("HybridShowDialPadCommand", typeof(MvvmCommand), typeof(HybridVM));

		public MvvmCommand DialCommand { get { return (MvvmCommand)GetValue(DialCommandProperty); } set { SetValue(DialCommandProperty, value); } }
		public static readonly DependencyProperty DialCommandProperty = DependencyProperty.Register("DialCommand", typeof(MvvmCommand), typeof(HybridVM));

        public MvvmCommand StopRecordingCommand { get { return (MvvmCommand)GetValue(StopRecordingCommandProperty); } set { SetValue(StopRecordingCommandProperty, value); } }
        public static readonly DependencyProperty StopRecordingCommandProperty = DependencyProperty.Register("StopRecordingCommand", typeof(MvvmCommand), typeof(HybridVM));

        public MvvmCommand StartRecordingCommand { get { return (MvvmCommand)GetValue(StartRecordingCommandProperty); } set { SetValue(StartRecordingCommandProperty, value); } }
        public static readonly DependencyProperty StartRecordingCommandProperty = DependencyProperty.Register("StartRecordingCommand", typeof(MvvmCommand), typeof(HybridVM));

        /// <summary>
        /// Hybrid Position follows Hybrid 1 | 2 | 3 | 4 mapping.  NOT DisplayOrder
        /// </summary>
        public Int32 HybridPosition { get { return Model != null ? Model.HybridPosition : 0; } }

        #endregion
        #region Coding

        /// <summary>
        /// Defaults to 1, so DisplayPosition gives "A" when the parameterless constructor is used.
        /// </summary>
        private Int32 _displayOrder = 1;
        private String[] _abc = { "A", "B", "C", "D" };

        /// <summary>
        /// Leaves Model, DialPad and every command null, so HybridPosition returns 0 and Dispose
        /// skips the null members.
        /// </summary>
        public HybridVM()
        {
            Model = null;
        }

        /// <summary>
        /// The order matters: SetupCommands ends by evaluating Hold and Drop, which read Model, so
        /// the model must already be set. DialPadVM receives DialCommand, which would still be null
        /// before SetupCommands runs.
        /// </summary>
        public HybridVM(AppVM appVM, Int32 displayOrder, HybridModel model)
        {
            _appVM = appVM;
            _displayOrder = displayOrder;
    
            UpdateModel(model);

            SetupCommands();

            DialPad = new DialPadVM(DialCommand);
        }

        /// <summary>
        /// Can be called again to swap in a new model; the model argument is dereferenced at once,
        /// so it must not be null.
        /// </summary>
        public void UpdateModel(HybridModel model)
        {
            if (Model != null)
                Model.RecordingChanged -= Model_RecordingChanged;
            Model = model;

            State = model.State;
            ConferenceMode = model.ConferenceMode;
            DumpMode = model.DumpMode;

            // One associated line shows that caller's details, several show "Conference", and none
            // clears both fields.
            if (model.AssociatedLines.Count == 1)
            {
                CallerName = model.AssociatedLines.First().CallDetails.Name;
                CallerLocation = model.AssociatedLines.First().CallDetails.Location;
            }
            else if (model.AssociatedLines.Count > 1)
            {
                CallerName = "Conference";
                CallerLocation = "";
            }
            else
            {
                CallerName = CallerLocation = "";
            }

            // The handler on any previous model was removed above, so only the current model
            // holds a single handler pointing at this view model.
            model.RecordingChanged += Model_RecordingChanged;
            Recording = model.Recording;
            // Anything above RecordingMode.None counts as permission for manual recording, so this
            // relies on None sorting lowest in that enum.
            AllowManualRecording = model.AllowRecording > RecordingMode.None;
        }
        /// <summary>
        /// The event may arrive off the UI thread, and dependency properties may only be set on
        /// their dispatcher, so the write is marshalled with a synchronous Invoke. Model is read
        /// inside the delegate, so it always reflects the model current at that moment.
        /// </summary>
        private void Model_RecordingChanged(object sender, EventArgs e)
        {
            this.Dispatcher.Invoke( ()=> {
                Recording = Model.Recording;
            });
        }
        private void SetupCommands()
        {
            HybridHoldCommand = new MvvmCommand(
            (parameter) => { Model.HoldAllLines(); },
            (parameter2) => {
                // Hold and Drop share one rule: off in conference mode and off when the model is
                // Idle. When the command itself is passed as the parameter, the result is also
                // pushed into its IsButtonEnabled.
                Boolean enabled = !ConferenceMode && Model.State != HybridModelState.Idle;
                var cmd = parameter2 as MvvmCommand;
                if (cmd != null)
                    cmd.IsButtonEnabled = enabled;
                return enabled;
            });

            HybridDropCommand = new MvvmCommand(
            (parameter) => { Model.DropAllLines(); },
            (parameter2) => {
                Boolean enabled = !ConferenceMode && Model.State != HybridModelState.Idle;
                var cmd = parameter2 as MvvmCommand;
                if (cmd != null)
                    cmd.IsButtonEnabled = enabled;
                return enabled;
            });

            // Turning conference on locks the lines and, if dump mode is on, turns it off. Turning
            // conference off unlocks the lines. Hold and Drop are re-evaluated afterwards because
            // their can-execute depends on ConferenceMode.
            HybridConferenceModeCommand = new MvvmCommand((parameter) => {
                ConferenceMode = !ConferenceMode;
                if (ConferenceMode)
                {
                    Model.LockLines();
                    if (DumpMode)
                    {
                        // The dump command flips DumpMode to false. With DumpMode false, its own
                        // check fails, so it does not call back into this command.
                        HybridDumpModeCommand.Execute(null);
                    }
                }
                else
                {
                    Model.UnlockLines();
                }
                HybridHoldCommand.EvaluateCanExecute();
                HybridDropCommand.EvaluateCanExecute();
            }, null);

            // The new DumpMode is written through to the model. If it is turned on during
            // conference mode, the conference command runs, flips ConferenceMode to false and
            // unlocks the lines, without coming back here.
            HybridDumpModeCommand = new MvvmCommand((parameter) => {
                DumpMode = !DumpMode;
                Model.DumpMode = DumpMode;
                if (DumpMode && ConferenceMode)
                {
                    HybridConferenceModeCommand.Execute(null);
                }
            }, null);

            HybridShowDialPadCommand = new MvvmCommand((parameter) => {
                // The pad can only open while the model is Idle. If the pad is shown, it closes;
                // if it is hidden and the state is not Idle, it stays hidden.
                DialPad.ShowDialPad = !DialPad.ShowDialPad && Model.State == HybridModelState.Idle;
            }, null);

            DialCommand = new MvvmCommand((parameter) => {
                // The parameter is converted with ToString, so a null parameter throws. The pad is
                // hidden after the dial request.
                Model.DialFromHybrid(parameter.ToString());
                DialPad.ShowDialPad = false;
            }, null);


            StartRecordingCommand = new MvvmCommand(
            (parameter) => {
                // The Recording check here guards execution even when the can-execute check is
                // bypassed.
                if (!Recording)
                {
                    Model.StartRecording();
                }
            },
            (parameter2) => {
                // Start needs permission, no current recording and at least one associated line.
                // For example, with AllowManualRecording true, Recording false and two lines, it
                // returns true.
                Boolean enabled = AllowManualRecording && !Recording && Model.AssociatedLines.Count > 0;
                var cmd = parameter2 as MvvmCommand;
                if (cmd != null)
                    cmd.IsButtonEnabled = enabled;
                return enabled;
            });

            StopRecordingCommand = new MvvmCommand(
            (parameter) => {
                if(Recording)
                {
                    Model.StopRecording();
                }
            }, 
            (parameter2) => {
                // Stop depends only on Recording, which Model_RecordingChanged keeps in step with
                // the model.
                Boolean enabled = Recording;
                var cmd = parameter2 as MvvmCommand;
                if (cmd != null)
                    cmd.IsButtonEnabled = enabled;
                return enabled;
            });

			// Gives Hold and Drop their initial enabled state from the model copied in the
			// constructor.
			HybridHoldCommand.EvaluateCanExecute();
			HybridDropCommand.EvaluateCanExecute();
        }

        /// <summary>
        /// The dial pad and every command are disposed here before the base class. The handler
        /// added to Model.RecordingChanged is removed.
        /// </summary>
        public override void Dispose()
        {
            // Model is null after the parameterless constructor, so the handler is removed only
            // when a model exists.
            if (Model != null)
                Model.RecordingChanged -= Model_RecordingChanged;
            DialPad?.Dispose();
            
            HybridHoldCommand?.Dispose();
            HybridDropCommand?.Dispose();
            HybridConferenceModeCommand?.Dispose();
            HybridDumpModeCommand?.Dispose();
            HybridShowDialPadCommand?.Dispose();
            DialCommand?.Dispose();
            StartRecordingCommand?.Dispose();
            StopRecordingCommand?.Dispose();
            
            base.Dispose();
        }
        #endregion
    }
}
