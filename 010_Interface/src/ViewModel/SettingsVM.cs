/*
 * Mirrors the saved application settings for the settings page and writes edits back to the model
 * after they have stopped changing for a while. The constructor copies values out of the model and
 * the app view model, and most edits then only set RequiresSave, which also records the time. A
 * one-second dispatcher timer waits until two seconds have passed with no further edit, compares
 * every field with the model, and saves once if any field differs. The USB headset switch skips
 * this delay and is applied as soon as it changes. The commands pass studio, show and phone-system
 * changes to the app view model, and some of them hide the settings dialog first.
 */
#region Assemblies

using Core.Model;
using VelroTo.Common;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

#endregion

namespace Interface.ViewModel
{
    public class SettingsVM : ViewModelBase
    {
        #region PROPERTIES
        public static readonly DependencyProperty ShowSettingsPageProperty = DependencyProperty.Register("ShowSettingsPage", typeof(bool), typeof(SettingsVM), new PropertyMetadata(false));

        /// <summary>
        /// Like most edited settings below, a change here only marks RequiresSave; the value
        /// reaches the model later, once the timer tick finds the edits have settled.
        /// </summary>
        public static readonly DependencyProperty ChatnameProperty = DependencyProperty.Register("Chatname", typeof(string), typeof(SettingsVM), new PropertyMetadata("",
            (s, e) => {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string Chatname { get => (string)GetValue(ChatnameProperty); set { SetValue(ChatnameProperty, value); } }

        /// <summary>
        /// Applied as soon as it changes instead of waiting for the timer. The IsSetup check means
        /// the constructor's own assignment, and any instance built with the parameterless
        /// constructor, never reach the model.
        /// </summary>
        public static readonly DependencyProperty EnableUSBHeadsetProperty = DependencyProperty.Register("EnableUSBHeadset", typeof(bool), typeof(SettingsVM), new PropertyMetadata(false, 
            (s,e) => {
                SettingsVM vm = s as SettingsVM;
                if (vm != null && vm.IsSetup)
                {
                    vm._model.UpdateUSBHeadset((bool)e.NewValue);
                    string logmessage = (bool)e.NewValue ? "USB Enabled, updating USB device." : "USB Disabled, change to Vset mode.";
                    Log.General.WriteLine(logmessage);
                    vm._appVM.mainModel.UpdateVoiceDevice();
                }
            }));
        public bool EnableUSBHeadset { get => (bool)GetValue(EnableUSBHeadsetProperty); set { SetValue(EnableUSBHeadsetProperty, value); } }

        /// <summary>
        /// Kept as text so the field can hold a partly typed address; it is parsed only during the
        /// timer tick.
        /// </summary>
        public static readonly DependencyProperty PhoneSystemIPPProperty = DependencyProperty.Register("PhoneSystemIP", typeof(string), typeof(SettingsVM), new PropertyMetadata("", 
            (s,e) => {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string PhoneSystemIP { get => (string)GetValue(PhoneSystemIPPProperty); set { SetValue(PhoneSystemIPPProperty, value); } }

        /// <summary>
        /// Studio and show names have no change callback and are never saved here. They are read
        /// from BrabevexModel and re-read by RefreshStudioShowNames.
        /// </summary>
        public static readonly DependencyProperty StudioNameProperty = DependencyProperty.Register("StudioName", typeof(string), typeof(SettingsVM), new PropertyMetadata(""));
        public string StudioName { get => (string)GetValue(StudioNameProperty); set { SetValue(StudioNameProperty, value); } }

        public static readonly DependencyProperty ShowNameProperty = DependencyProperty.Register("ShowName", typeof(string), typeof(SettingsVM), new PropertyMetadata(""));
        public string ShowName { get => (string)GetValue(ShowNameProperty); set { SetValue(ShowNameProperty, value); } }

        /// <summary>
        /// The constructor stores the model's list reference, so this list and the one in the model
        /// are the same object.
        /// </summary>
        public static readonly DependencyProperty SoundInputListProperty = DependencyProperty.Register("SoundInputList", typeof(List<string>), typeof(SettingsVM));
        public List<string> SoundInputList { get => (List<string>)GetValue(SoundInputListProperty); set { SetValue(SoundInputListProperty, value); } }

        public static readonly DependencyProperty SelectedSoundInProperty = DependencyProperty.Register("SelectedSoundIn", typeof(string),
            typeof(SettingsVM), new PropertyMetadata("",
            (s, e) => {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string SelectedSoundIn { get => (string)GetValue(SelectedSoundInProperty); set { SetValue(SelectedSoundInProperty, value); } }

        public static readonly DependencyProperty SoundOutputListProperty = DependencyProperty.Register("SoundOutputList", typeof(List<string>), typeof(SettingsVM));
        public List<string> SoundOutputList { get => (List<string>)GetValue(SoundOutputListProperty); set { SetValue(SoundOutputListProperty, value); } }

        public static readonly DependencyProperty SelectedSoundOutProperty = DependencyProperty.Register("SelectedSoundOut", typeof(string), 
            typeof(SettingsVM), new PropertyMetadata("",
            (s, e) => {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string SelectedSoundOut { get => (string)GetValue(SelectedSoundOutProperty); set { SetValue(SelectedSoundOutProperty, value); } }

        /// <summary>
        /// Holds exactly the two entries added in the constructor. The save step only checks
        /// whether the selected entry starts with "24".
        /// </summary>
        public static readonly DependencyProperty ClockFormatsProperty = DependencyProperty.Register("ClockFormats", typeof(List<string>), typeof(SettingsVM));
        public List<string> ClockFormats { get => (List<string>)GetValue(ClockFormatsProperty); set { SetValue(ClockFormatsProperty, value); } }

        public static readonly DependencyProperty SelectedClockFormatProperty = DependencyProperty.Register("SelectedClockFormat", typeof(string),
            typeof(SettingsVM), new PropertyMetadata("",
            (s, e) => {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string SelectedClockFormat { get => (string)GetValue(SelectedClockFormatProperty); set { SetValue(SelectedClockFormatProperty, value); } }

        public static readonly DependencyProperty LocalIPAddressProperty = DependencyProperty.Register("LocalIPAddress", typeof(string), typeof(SettingsVM),
            new PropertyMetadata("", (s, e) =>
            {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }) );
        public string LocalIPAddress { get => (string)GetValue(LocalIPAddressProperty); set { SetValue(LocalIPAddressProperty, value); } }

        public static readonly DependencyProperty RecordingLocationProperty = DependencyProperty.Register("RecordingLocation", typeof(string), typeof(SettingsVM),
            new PropertyMetadata("", (s, e) =>
            {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string RecordingLocation { get => (string)GetValue(RecordingLocationProperty); set { SetValue(RecordingLocationProperty, value); } }

        /// <summary>
        /// The default "Manual" matches one of the two RecordModeOptions entries; only the text
        /// "Automatic" maps to AutoRecord being true.
        /// </summary>
        public static readonly DependencyProperty RecordingModeProperty = DependencyProperty.Register("RecordingMode", typeof(string), typeof(SettingsVM), 
            new PropertyMetadata("Manual", (s, e) =>
            {
                SettingsVM vm = s as SettingsVM;
                if (vm != null)
                    vm.RequiresSave = true;
            }));
        public string RecordingMode { get => (string)GetValue(RecordingModeProperty); set { SetValue(RecordingModeProperty, value); } }

        public static readonly DependencyProperty RecordModeOptionsProperty = DependencyProperty.Register("RecordModeOptions", typeof(List<string>),
            typeof(SettingsVM));
        public List<string> RecordModeOptions { get => (List<string>)GetValue(RecordModeOptionsProperty); set { SetValue(RecordModeOptionsProperty, value); } }

        /// <summary>
        /// Time of the most recent edit; the timer tick measures the two-second quiet period from
        /// this value.
        /// </summary>
        public DateTime LastChange { get { lock (_lock) { return _lastChange; } } set { lock (_lock) { _lastChange = value; } } }
        object _lock = new object();
        DateTime _lastChange = DateTime.Now;
        bool _requiresSave;

        /// <summary>
        /// Setting the flag to true restamps the change time, so each new edit pushes the save
        /// back. Setting it to false leaves the stamp as it is.
        /// </summary>
        public bool RequiresSave
        {
            get { return _requiresSave; }
            set { if (value) _lastChange = DateTime.Now; _requiresSave = value; }
        }

        /// <summary>
        /// A plain property set once in the constructor; it is false when the app has no VSet
        /// object, and nothing here refreshes it later.
        /// </summary>
        public bool VsetConnected { get; set; }

        /// <summary>
        /// Registered with a default of false, but the full constructor sets it to true.
        /// </summary>
        public static readonly DependencyProperty LiteModeProperty = DependencyProperty.Register("LiteMode", typeof(bool), typeof(SettingsVM), new PropertyMetadata(false));
        public bool LiteMode { get => (bool)GetValue(LiteModeProperty); set => SetValue(LiteModeProperty, value); }

        #endregion

        #region COMMANDS

        public static readonly DependencyProperty ChangeStudioCommandProperty = DependencyProperty.Register("ChangeStudioCommand", typeof(MvvmCommand), typeof(SettingsVM));
        public MvvmCommand ChangeStudioCommand { get => (MvvmCommand)GetValue(ChangeStudioCommandProperty); set => SetValue(ChangeStudioCommandProperty, value); }

        public static readonly DependencyProperty ChangeShowCommandProperty = DependencyProperty.Register("ChangeShowCommand", typeof(MvvmCommand), typeof(SettingsVM));
        public MvvmCommand ChangeShowCommand { get => (MvvmCommand)GetValue(ChangeShowCommandProperty); set => SetValue(ChangeShowCommandProperty, value); }

        public static readonly DependencyProperty ChangePhoneSystemCommandProperty = DependencyProperty.Register("ChangePhoneSystemCommand", typeof(MvvmCommand), typeof(SettingsVM));
        public MvvmCommand ChangePhoneSystemCommand { get => (MvvmCommand)GetValue(ChangePhoneSystemCommandProperty); set => SetValue(ChangePhoneSystemCommandProperty, value); }

        public static readonly DependencyProperty CloseCommandProperty = DependencyProperty.Register("CloseCommand", typeof(MvvmCommand), typeof(SettingsVM));
        public MvvmCommand CloseCommand { get => (MvvmCommand)GetValue(CloseCommandProperty); set => SetValue(CloseCommandProperty, value); }

        public static readonly DependencyProperty RecordingCommandProperty = DependencyProperty.Register("RecordingCommand", typeof(MvvmCommand), typeof(SettingsVM));
        public MvvmCommand RecordingCommand { get => (MvvmCommand)GetValue(RecordingCommandProperty); set => SetValue(RecordingCommandProperty, value); }

        public static readonly DependencyProperty RegionalCommandProperty = DependencyProperty.Register("RegionalCommand", typeof(MvvmCommand), typeof(SettingsVM));
        public MvvmCommand RegionalCommand { get => (MvvmCommand)GetValue(RegionalCommandProperty); set => SetValue(RegionalCommandProperty, value); }

        #endregion

        private SettingsModel _model;
        private AppVM _appVM;
        /// <summary>
        /// Becomes true only at the end of the full constructor; the USB headset callback ignores
        /// changes until then.
        /// </summary>
        public bool IsSetup = false;

        #region CONSTRUCTORS

        /// <summary>
        /// The model values are assigned before IsSetup is set. Those assignments can fire the
        /// change callbacks and mark RequiresSave, so the first tick after about two seconds
        /// compares every field and saves only if one of them differs from the model.
        /// </summary>
        public SettingsVM(SettingsModel model, AppVM appVM)
        {
            _model = model;
            _appVM = appVM;
            Chatname = model.Chatname;
            EnableUSBHeadset = model.EnableUSBHeadset;
            // The model holds an IP address object; it is shown here as text and parsed back when
            // saved.
            PhoneSystemIP = model.PhoneSystemIP.ToString();
            StudioName = appVM.mainModel.BrabevexModel.StudioName;
            ShowName = appVM.mainModel.BrabevexModel.ShowName;
            LocalIPAddress = model.LocalIPAddress;
            SoundInputList = model.SoundCardInputs;
            SelectedSoundIn = model.SoundCardIn;
            SoundOutputList = model.SoundCardOutputs;
            SelectedSoundOut = model.SoundCardOut;
            ClockFormats = new List<string>();
            ClockFormats.Add("12 Hour - 1:30PM");
            ClockFormats.Add("24 Hour - 13:30");
            // Maps the model's flag onto one of the two display strings, which must match the
            // ClockFormats entries exactly for the view to show a selection.
            SelectedClockFormat = model.TwentyFourHourClock ? "24 Hour - 13:30" : "12 Hour - 1:30PM";
            // Falls back to false when the app has no VSet object.
            VsetConnected = (appVM.mainModel.BrabevexModel.VSet != null) ? appVM.mainModel.BrabevexModel.VSet.IsAvailable : false;
            RecordModeOptions = new List<string>();
            RecordModeOptions.Add("Manual");
            RecordModeOptions.Add("Automatic");
            RecordingMode = model.AutoRecord ? "Automatic" : "Manual";
            RecordingLocation = model.RecordingFolder;
            LiteMode = true;

            // A DispatcherTimer raises Tick on the dispatcher thread that created it, so saves run
            // on the same thread as the edits. Nothing in this class stops the timer.
            DispatcherTimer timer = new DispatcherTimer();
            timer.Tick += new EventHandler(DispatcherTimer_Tick);
            timer.Interval = new TimeSpan(0, 0, 1);
            timer.Start();

            SetupCommands();
            // Set last, so the EnableUSBHeadset assignment above does not trigger a device update.
            IsSetup = true;
        }

        /// <summary>
        /// Leaves the model, the app view model, the commands and the timer unset, and IsSetup
        /// stays false.
        /// </summary>
        public SettingsVM()
        {
        }
		#endregion

		#region METHODS
		public void RefreshStudioShowNames()
		{
            StudioName = _appVM.mainModel.BrabevexModel.StudioName;
            ShowName = _appVM.mainModel.BrabevexModel.ShowName;
        }

        /// <summary>
        /// Example: an edit at 10:00:00.3 sets the stamp. Ticks at about 10:00:01 and 10:00:02 find
        /// less than two seconds have passed, and the tick near 10:00:03 saves. Any edit in between
        /// resets that wait.
        /// </summary>
        private void DispatcherTimer_Tick(object sender, EventArgs e)
        {
            if (RequiresSave)
            {
                if (DateTime.Now.Subtract(LastChange) > TimeSpan.FromSeconds(2))
                {
                    // Cleared before the comparison, so each settled batch of edits is checked
                    // once. If nothing differs, nothing is saved until the next edit marks the
                    // flag again.
                    RequiresSave = false;
                    // String.CompareTo returns a positive value for a null argument, so a null
                    // selection counts as a sound change.
                    bool soundchanged = (_model.SoundCardIn.CompareTo(SelectedSoundIn) != 0) || (_model.SoundCardOut.CompareTo(SelectedSoundOut) != 0);
                    bool autoRecordFlag = RecordingMode == "Automatic";

                    // Save runs only if at least one field differs from the model. Every field is
                    // then copied together, not just the ones that changed.
                    if (soundchanged || _model.Chatname.CompareTo(Chatname) != 0 || _model.PhoneSystemIP.ToString().CompareTo(PhoneSystemIP) != 0 ||
                        _model.TwentyFourHourClock != SelectedClockFormat.StartsWith("24") || _model.LocalIPAddress.CompareTo(LocalIPAddress) != 0 ||
                        _model.AutoRecord.CompareTo(autoRecordFlag) != 0 || _model.RecordingFolder.CompareTo(RecordingLocation) != 0)
                    {
                        _model.SoundCardIn = SelectedSoundIn;
                        _model.SoundCardOut = SelectedSoundOut;
                        _model.Chatname = Chatname;
                        System.Net.IPAddress newIP;
                        // Text that does not parse leaves the model's previous address in place,
                        // while the other fields are still written and saved.
                        if (System.Net.IPAddress.TryParse(PhoneSystemIP, out newIP))
                        {
                            _model.PhoneSystemIP = newIP;
                        }
                        // "24 Hour - 13:30" gives true and "12 Hour - 1:30PM" gives false.
                        _model.TwentyFourHourClock = SelectedClockFormat.StartsWith("24");
                        _model.LocalIPAddress = LocalIPAddress;
                        _model.AutoRecord = autoRecordFlag;
                        _model.RecordingFolder = RecordingLocation;
                        _model.Save();

                        // Only a sound card change refreshes the voice device here; the USB
                        // headset switch does its own refresh in its callback.
                        if (soundchanged)
                        {
                            Log.General.WriteLine("Soundcard setting changes, Updating USB device.");
                            _appVM.mainModel.UpdateVoiceDevice();
                        }
                    }
                }
            }
        }

        private void SetupCommands()
        {
            ChangeStudioCommand = new MvvmCommand(
                (parameter) =>
                {
                    // The show is changed only if ChangeStudio returns true.
                    if (_appVM.ChangeStudio())
                        _appVM.ChangeShow();
                }, null);

            ChangeShowCommand = new MvvmCommand(
                (parameter) =>
                {
                    _appVM.ChangeShow();
                }, null);

            ChangePhoneSystemCommand = new MvvmCommand(
                (parameter) =>
                {
                    _appVM.ChangePhoneSystem();
                }, null);

            CloseCommand = new MvvmCommand(
                (parameter) =>
                {
                    // Collapsing only hides the dialog. This view model and its timer stay alive,
                    // so edits still pending are saved once they settle.
                    _appVM.SettingsDialog.Visibility = Visibility.Collapsed;
                }, null);

            RecordingCommand = new MvvmCommand(
                (parameter) =>
                {
                    // The settings dialog is hidden before the recording manager opens; the
                    // regional command below follows the same order.
                    _appVM.SettingsDialog.Visibility = Visibility.Collapsed;
                    _appVM.ShowRecordingManager();
                },null);

            RegionalCommand = new MvvmCommand(
                (parameter) =>
                {
                    _appVM.SettingsDialog.Visibility = Visibility.Collapsed;
                    _appVM.ShowRegionalSettings();
                }, null);
        }
		#endregion
	}
}
