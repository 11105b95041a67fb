/*
 * Builds the main view model around the engine model and passes the engine's and cloud's events
 * onto the UI thread, where they rebuild or patch the lines, hybrids, call log, directory, chat
 * and schedules. Studio and show are chosen through list dialogs. The first show chosen runs
 * sign-in and then a check on how many desks share the studio. Smaller view models share the one
 * engine model through the AppVM reference they are given: one edits and saves regional dialling
 * codes, one formats recordings for display, and a scheduler pair keeps the schedule list. A
 * one-second timer sorts the next schedule into countdown, imminent, next, now or past states.
 */
using Core;
using Core.Brabevex;
using Core.Cloud;
using Core.Engine;
using Core.Model;
using Interface.View;
using Interface.View.Dialogs;
using Interface.ViewModel;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using VelroTo.Common;
using System.Linq;
using System.Windows.Threading;
using System.Security.Policy;

namespace Interface.ViewModel
{
    /// <summary>
    /// The program's main view model. It makes the engine (asking for the phone system's address
    /// while it cannot be reached), holds the view models of the lines, hybrids, call log,
    /// directory, scheduler, chat and settings, and follows the engine's phone-system and cloud
    /// events on the UI dispatcher. Studio and show are chosen with the list dialog; after the
    /// first show the desk signs in to the cloud and the licence sets the Lite or Full modes.
    /// </summary>
    public class AppVM : ViewModelBase
    {
        /// <summary>
        /// Set only by the constructor, which does not return until construction succeeds, so it is
        /// never null on a finished instance. RegionalSettingsVM, ScheduleManagerVM and SchedulerVM
        /// reach the engine through this field.
        /// </summary>
        public MainModel mainModel;

        /// <summary>
        /// Raised with empty arguments once new phone-system connection details are confirmed,
        /// either from ChangePhoneSystem or from the client-limit dialog.
        /// </summary>
        public event EventHandler RestartAppChanged;
        /// <summary>
        /// Raised only by CloseApp, which the client-limit dialog reaches when neither of its two
        /// options is chosen.
        /// </summary>
        public event EventHandler CloseAppEvent;

        public static readonly DependencyProperty LinesProperty = DependencyProperty.Register("Lines", typeof(ObservableCollection<LineVM>), typeof(AppVM));
        /// <summary>
        /// Holds one view model per engine line, in the engine's order. LinesChanged either
        /// rebuilds the whole list or replaces a single element.
        /// </summary>
        public ObservableCollection<LineVM> Lines { get => (ObservableCollection<LineVM>)GetValue(LinesProperty); set => SetValue(LinesProperty, value); }

        /// <summary>
        /// A value of -1 means no line is selected. LinesChanged saves this index before changing
        /// the collection and writes it back afterwards, because clearing or replacing items in a
        /// collection bound to a selector can drop the selection.
        /// </summary>
        public static readonly DependencyProperty LinesSelectedIndexProperty = DependencyProperty.Register("LinesSelectedIndex", typeof(int), typeof(AppVM), new PropertyMetadata(-1));
        public int LinesSelectedIndex { get => (int)GetValue(LinesSelectedIndexProperty); set => SetValue(LinesSelectedIndexProperty, value); }

        public static readonly DependencyProperty HybridsProperty = DependencyProperty.Register("Hybrids", typeof(ObservableCollection<HybridVM>), typeof(AppVM));
        /// <summary>
        /// Rebuilt in full by RefreshHybrids. Each element carries a display number that counts up
        /// from 1 in the engine's order.
        /// </summary>
        public ObservableCollection<HybridVM> Hybrids { get => (ObservableCollection<HybridVM>)GetValue(HybridsProperty); set => SetValue(HybridsProperty, value); }

        /// <summary>
        /// The hybrid a line is taken on air to; choosing one makes it the engine's selected hybrid.
        /// </summary>
        public static readonly DependencyProperty HybridsSelectedIndexProperty = DependencyProperty.Register("HybridsSelectedIndex", typeof(int), typeof(AppVM),
            new PropertyMetadata(-1, (s, e) => ((AppVM)s).SelectHybrid((int)e.NewValue)));
        public int HybridsSelectedIndex { get => (int)GetValue(HybridsSelectedIndexProperty); set => SetValue(HybridsSelectedIndexProperty, value); }

        public static readonly DependencyProperty CallLogListProperty = DependencyProperty.Register("CallLogList", typeof(CallLogListVM), typeof(AppVM));
        public CallLogListVM CallLogList { get => (CallLogListVM)GetValue(CallLogListProperty); set => SetValue(CallLogListProperty, value); }

        public static readonly DependencyProperty SelectedCallLogProperty = DependencyProperty.Register("SelectedCallLog", typeof(CallLogVM), typeof(AppVM));
        /// <summary>
        /// Written only through CallLogSelectedIndexChanged.
        /// </summary>
        public CallLogVM SelectedCallLog { get => (CallLogVM)GetValue(SelectedCallLogProperty); set => SetValue(SelectedCallLogProperty, value); }

        public static readonly DependencyProperty DirectoryTabProperty = DependencyProperty.Register("DirectoryTab", typeof(DirectoryTabVM), typeof(AppVM));
        public DirectoryTabVM DirectoryTab { get => (DirectoryTabVM)GetValue(DirectoryTabProperty); set => SetValue(DirectoryTabProperty, value); }

        public static readonly DependencyProperty SchedulerProperty = DependencyProperty.Register("Scheduler", typeof(SchedulerVM), typeof(AppVM));
        public SchedulerVM Scheduler { get => (SchedulerVM)GetValue(SchedulerProperty); set => SetValue(SchedulerProperty, value); }

        public static readonly DependencyProperty ChatProperty = DependencyProperty.Register("Chat", typeof(ChatVM), typeof(AppVM));
        public ChatVM Chat { get => (ChatVM)GetValue(ChatProperty); set => SetValue(ChatProperty, value); }

        public static readonly DependencyProperty SettingsProperty = DependencyProperty.Register("Settings", typeof(SettingsVM), typeof(AppVM));
        public SettingsVM Settings { get => (SettingsVM)GetValue(SettingsProperty); set => SetValue(SettingsProperty, value); }

        /// <summary>
        /// Starts as Producer. UserModeCommand replaces it by parsing its parameter as a Mode
        /// member name.
        /// </summary>
        public static readonly DependencyProperty UserModeProperty = DependencyProperty.Register("UserMode", typeof(Mode), typeof(AppVM), new PropertyMetadata(Mode.Producer));
        public Mode UserMode { get => (Mode)GetValue(UserModeProperty); set => SetValue(UserModeProperty, value); }

        /// <summary>
        /// Mirrors the cloud connection's Connected flag. It is re-read on every PropertyChanged
        /// the connection raises, whichever property changed.
        /// </summary>
        public static readonly DependencyProperty CloudConnectedProperty = DependencyProperty.Register("CloudConnected", typeof(bool), typeof(AppVM), new PropertyMetadata(false));
        public bool CloudConnected { get => (bool)GetValue(CloudConnectedProperty); set => SetValue(CloudConnectedProperty, value); }

        public static readonly DependencyProperty UserModeCommandProperty = DependencyProperty.Register("UserModeCommand", typeof(MvvmCommand), typeof(AppVM));
        public MvvmCommand UserModeCommand { get => (MvvmCommand)GetValue(UserModeCommandProperty); set => SetValue(UserModeCommandProperty, value); }

        public static readonly DependencyProperty ShowSettingsCommandProperty = DependencyProperty.Register("ShowSettingsCommand", typeof(MvvmCommand), typeof(AppVM));
        public MvvmCommand ShowSettingsCommand { get => (MvvmCommand)GetValue(ShowSettingsCommandProperty); set => SetValue(ShowSettingsCommandProperty, value); }

        /// <summary>
        /// Holds at most one open settings window: ShowSettingsCommand closes the previous one
        /// before opening another, and Dispose closes whatever is left.
        /// </summary>
        public View.Dialogs.Settings SettingsDialog;
        /// <summary>
        /// RegionalSettingsVM hides this window through this field after a save or close, and
        /// ShowRegionalSettings replaces it with a new one.
        /// </summary>
        public RegionalSettings RegionalSettingsDialog;

        /// <summary>
        /// Calls are dialled on the USB headset when it is enabled and the licence is above Lite,
        /// as the engine chooses the voice device; otherwise on the desk phone.
        /// </summary>
        public bool UsbHeadsetMode
        {
            // Both conditions must hold. For example, an enabled headset under a Lite licence
            // still gives false, so DialFromFreeLine falls back to the desk phone.
            get { return mainModel.BrabevexModel.USBHeadsetEnabled && FullLicense; }
        }

        private bool FullLicense
        {
            // Compares the enum's order: any licence type ranked above Lite counts as full, while
            // Lite and anything below it get the Lite modes.
            get { return mainModel.License > LicenseType.Lite; }
        }

        /// <summary>
        /// False until the first show is chosen: until then a cancelled choice ends the program.
        /// </summary>
        private bool _started;

        /// <summary>
        /// Keeps trying to build the engine model; there is no retry limit. Each failure is logged
        /// and the connection dialog is shown. A confirmed dialog leads to another attempt, while a
        /// cancelled one throws UserAbortedException, so the caller never receives a half-built
        /// instance.
        /// </summary>
        public AppVM()
        {
            while (mainModel == null)
            {
                try
                {
                    mainModel = new MainModel();
                }
                catch (Exception ex)
                {
                    Log.General.WriteError("Cannot connect to the phone system. {0}", ex.Message);
                    if (!AskPhoneSystem())
                        throw new UserAbortedException();
                }
            }

            // Every child view model exists before any engine or cloud handler is attached. The
            // handlers run later on the dispatcher and may use any of them.
            Lines = new ObservableCollection<LineVM>();
            Hybrids = new ObservableCollection<HybridVM>();
            CallLogList = new CallLogListVM(this, mainModel.Config.TwentyFourHourClock);
            DirectoryTab = new DirectoryTabVM(this);
            Scheduler = new SchedulerVM(this);
            Chat = new ChatVM(mainModel.Chat);
            Settings = new SettingsVM(mainModel.Settings, this);

            BrabevexModel brabevex = mainModel.BrabevexModel;
            // The event's sender is the line that changed. Any sender that is not a LineModel,
            // null included, becomes null, and LinesChanged then rebuilds every line.
            brabevex.RefreshLinesChanged += (s, e) => OnDispatcher(() => LinesChanged(s as LineModel));
            brabevex.RefreshHybridsChanged += (s, e) => OnDispatcher(RefreshHybrids);
            brabevex.ShowChanged += (s, e) => OnDispatcher(Settings.RefreshStudioShowNames);
            brabevex.NewChatMessageReceived += (s, e) => OnDispatcher(() => Chat.ReceiveMessage(e));
            brabevex.RefreshVoiceDevices += (s, e) => OnDispatcher(RefreshVoiceDevices);
            // Only lines whose Position equals the engine's on-air-next position are flagged, and
            // every other line is cleared. If no line matches, none is flagged.
            brabevex.RefreshOnAirNextChanged += (s, e) => OnDispatcher(() =>
            {
                foreach (LineVM line in Lines)
                    line.OnAirNext = line.Position == brabevex.OnAirNextLinePosition;
            });

            SignalR cloud = mainModel.CloudCommunication;
            // Each cloud handler turns the incoming DTOs into models on the UI thread before
            // giving them to the matching child view model.
            cloud.NewCallLogReceived += (s, e) => OnDispatcher(() =>
            {
                CallLogList.Add(e.CallLogs.Select(dto => new CallLogModel(dto, mainModel.Settings.ClientMac)).ToList());
                // Calls added under a Lite licence are trimmed as the mode does.
                if (!FullLicense)
                    CallLogList.SwitchModes(false);
            });
            cloud.UpdatedCallLogReceived += (s, e) => OnDispatcher(() =>
                CallLogList.Update(e.CallLogs.Select(dto => new CallLogModel(dto, mainModel.Settings.ClientMac)).ToList()));
            cloud.NewDirectoryEntryReceived += (s, e) => OnDispatcher(() =>
            {
                DirectoryTab.Add(e.DirectoryEntries.Select(dto => new DirectoryEntryModel(dto)).ToList());
                // Directory entries arriving under a Lite licence are switched back to the Lite
                // mode, in the same way as the call log.
                if (!FullLicense)
                    DirectoryTab.SwitchModes(false);
            });
            // The event's Parameter names the entry to remove. Removal goes to the directory tab
            // unchecked.
            cloud.DeleteDirectoryReceived += (s, e) => OnDispatcher(() => DirectoryTab.Remove(e.Parameter));
            cloud.NewScheduleEntryReceived += (s, e) => OnDispatcher(() => Scheduler.Add(e.ScheduleEntries));
            cloud.DeleteScheduleReceived += (s, e) => OnDispatcher(() => Scheduler.Remove(e.Parameter));
            cloud.PropertyChanged += (s, e) => OnDispatcher(() => CloudConnected = cloud.Connected);
            // The update window is modal and appears only when a release was found and it reports
            // an available upgrade; otherwise a finished check does nothing.
            mainModel.ReleaseChecked += (s, e) => OnDispatcher(() =>
            {
                if (mainModel.Release != null && mainModel.Release.UpgradeAvailable)
                    new Updater(mainModel.Release, this).ShowDialog();
            });

            UserModeCommand = new MvvmCommand(parameter =>
            {
                // The parameter's text must be a Mode member name, matched case-sensitively. Any
                // other text makes Enum.Parse throw, and a null parameter fails at ToString.
                UserMode = (Mode)Enum.Parse(typeof(Mode), parameter.ToString());
                UserModeButtonCheck();
            });
            ShowSettingsCommand = new MvvmCommand(parameter =>
            {
                // Closing the earlier window first keeps a single modeless settings window open,
                // always bound to the same SettingsVM.
                SettingsDialog?.Close();
                SettingsDialog = new View.Dialogs.Settings(Settings);
                SettingsDialog.Show();
            });
        }

        /// <summary>
        /// The engine raises its events on its own threads; the view models are used on the UI's.
        /// </summary>
        private void OnDispatcher(Action action)
        {
            // BeginInvoke queues the action and returns at once, so the engine's thread never
            // waits for the UI. Actions queued at the same priority run in the order their events
            // arrived.
            Dispatcher.BeginInvoke(action);
        }

        #region Studio, show, phone system and sign-in

        /// <summary>
        /// Asks for the studio and selects it. False when the phone system refuses it, or when the
        /// choice is cancelled after the start.
        /// </summary>
        public bool ChangeStudio()
        {
            // Keys are studio ids as text and values are names. The dialog preselects the key
            // whose name matches the current studio. When none matches, FirstOrDefault returns a
            // default pair with a null Key, and the ?? turns it into an empty string.
            Dictionary<string, string> studios = mainModel.BrabevexModel.GetStudioDict();
            ListDialog dialog = new ListDialog("Select studio", studios, studios.FirstOrDefault(s => s.Value == mainModel.BrabevexModel.StudioName).Key ?? "");
            dialog.ShowDialog();
            if (dialog.Cancelled)
                return Cancelled();
            // The chosen key must parse as an int. The studio and show names in settings are
            // refreshed whether or not the engine accepted the change.
            bool changed = mainModel.ChangeStudio(int.Parse(dialog.SelectedListItem));
            Settings.RefreshStudioShowNames();
            return changed;
        }

        /// <summary>
        /// Asks for the show and selects it. The first show chosen signs the desk in to the cloud;
        /// each one is followed by the check on the other desks in the studio.
        /// </summary>
        public bool ChangeShow()
        {
            // The engine's show keys are numbers. They become text for the dialog and are parsed
            // back from the chosen item below.
            Dictionary<string, string> shows = mainModel.BrabevexModel.GetShowDict().ToDictionary(s => s.Key.ToString(), s => s.Value);
            ListDialog dialog = new ListDialog("Select show", shows, shows.FirstOrDefault(s => s.Value == mainModel.BrabevexModel.ShowName).Key ?? "");
            dialog.ShowDialog();
            if (dialog.Cancelled)
                return Cancelled();
            // When the engine refuses the show, the method returns before sign-in and the client
            // check, so on first use _started stays false.
            if (!mainModel.ChangeShow(int.Parse(dialog.SelectedListItem)))
                return false;
            // Sign-in runs once, on the first accepted show. It comes before CheckClientLimit, so
            // that check reads the licence as it stands after sign-in.
            if (!_started)
            {
                _started = true;
                SignIn();
            }
            CheckClientLimit();
            return true;
        }

        /// <summary>
        /// Before the first show a cancelled dialog throws UserAbortedException. After it, the
        /// method returns false and the engine keeps its current studio or show, because no change
        /// was sent.
        /// </summary>
        private bool Cancelled()
        {
            if (!_started)
                throw new UserAbortedException();
            return false;
        }

        /// <summary>
        /// Asks for the phone system's connection details; the program restarts on them.
        /// </summary>
        public void ChangePhoneSystem()
        {
            // A cancelled dialog leaves everything as it was and raises no event.
            if (AskPhoneSystem())
                RestartAppChanged?.Invoke(this, EventArgs.Empty);
        }

        private static bool AskPhoneSystem()
        {
            // ShowDialog returns a nullable bool. Only true counts as confirmation; false, or null
            // from a window closed another way, counts as a cancel.
            return new ConnectionDetails().ShowDialog() == true;
        }

        /// <summary>
        /// Signs in with the stored token, else with the account the dialog asks for; the licence
        /// then sets the Lite or Full modes.
        /// </summary>
        private void SignIn()
        {
            // When the stored-token sign-in does not succeed, the account dialog is shown. If that
            // dialog is cancelled, SignedIn is not called.
            if (mainModel.SignIn().LoginState != LoginState.Success)
            {
                AccountLogin login = new AccountLogin(mainModel.CloudCommunication, mainModel.BrabevexModel, mainModel.Settings.ClientMac, mainModel.Settings.OtherClientMacs);
                if (login.ShowDialog() == true)
                    mainModel.SignedIn(login.AccountDetails.Response);
            }
            // These three switches run after every path through sign-in, including a cancelled
            // login, and use whatever licence the model then holds.
            DirectoryTab.SwitchModes(FullLicense);
            CallLogList.SwitchModes(FullLicense);
            Settings.LiteMode = !FullLicense;
        }

        /// <summary>
        /// A licence of Lite or less serves one desk in a studio: with others connected the client
        /// limit dialog offers another phone system (the program restarts on it), another studio
        /// (whose show choice checks again), or closing. A choice not carried through asks again.
        /// </summary>
        private void CheckClientLimit()
        {
            // For example, a Lite desk with one other connected client reaches the dialog, while a
            // full licence, or no other clients, returns at once.
            if (FullLicense || mainModel.BrabevexModel.OtherConnectedClients.Count == 0)
                return;
            ClientLimit dialog = new ClientLimit(this);
            dialog.ShowDialog();
            // The dialog's Tag is read as a nullable int: 1 means another phone system, 2 means
            // another studio, and anything else, including no Tag, closes the program.
            switch (dialog.Tag as int?)
            {
                case 1:
                    // Once new details are confirmed the restart event is raised and the method
                    // returns. A cancel re-enters this method and shows the client-limit dialog
                    // again.
                    if (AskPhoneSystem())
                        RestartAppChanged?.Invoke(this, EventArgs.Empty);
                    else
                        CheckClientLimit();
                    break;
                case 2:
                    // ChangeShow runs only if ChangeStudio succeeded, and a successful ChangeShow
                    // repeats this check for the new studio itself. Because _started is already
                    // true, cancelled dialogs return false here instead of throwing, so the
                    // recursion asks again.
                    if (!(ChangeStudio() && ChangeShow()))
                        CheckClientLimit();
                    break;
                default:
                    CloseApp();
                    break;
            }
        }

        public void CloseApp()
        {
            CloseAppEvent?.Invoke(this, EventArgs.Empty);
        }

        #endregion

        #region Lines and hybrids

        /// <summary>
        /// A line model is one line's new state; null is a refresh of every line. Line view models
        /// copy their model once, so each change makes a new one.
        /// </summary>
        private void LinesChanged(LineModel changed)
        {
            // Saved before the collection changes and restored after it, for the reason given on
            // the property.
            int selected = LinesSelectedIndex;
            int hybridOffset = mainModel.BrabevexModel.HybridOffset;
            if (changed == null)
            {
                // Each old view model is disposed before the collection is cleared, and a new one
                // is then made for every engine line, in engine order.
                foreach (LineVM line in Lines)
                    line.Dispose();
                Lines.Clear();
                foreach (LineModel model in mainModel.BrabevexModel.Lines)
                    Lines.Add(new LineVM(model, hybridOffset, this));
            }
            else
            {
                // Lines are matched by Position rather than by reference. A changed line that has
                // no view model yet is ignored until the next full refresh.
                int index = Lines.ToList().FindIndex(l => l.Position == changed.Position);
                if (index < 0)
                    return;
                LineVM old = Lines[index];
                // The new view model takes the slot before the old one is disposed, so the bound
                // collection never holds a disposed item.
                Lines[index] = new LineVM(changed, hybridOffset, this);
                old.Dispose();
            }
            LinesSelectedIndex = selected;
            // Every hybrid view model is refreshed from its current model after any line change,
            // including a change to a single line.
            foreach (HybridVM hybrid in Hybrids)
                hybrid.UpdateModel(hybrid.Model);
            // Makes WPF query every command's CanExecute again, so line buttons follow the new
            // line states.
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Rebuilds the hybrid list from the engine and numbers the view models 1, 2, 3 in engine
        /// order. The old view models are disposed first.
        /// </summary>
        private void RefreshHybrids()
        {
            foreach (HybridVM hybrid in Hybrids)
                hybrid.Dispose();
            Hybrids.Clear();
            int displayOrder = 1;
            foreach (HybridModel model in mainModel.BrabevexModel.Hybrids)
                Hybrids.Add(new HybridVM(this, displayOrder++, model));
            // The engine's selected hybrid is looked up with ==. If it is not in the new list the
            // first hybrid is chosen, and an empty list gives -1.
            int selected = Hybrids.ToList().FindIndex(h => h.Model == mainModel.BrabevexModel.SelectedHybrid);
            HybridsSelectedIndex = selected > -1 ? selected : Hybrids.Count > 0 ? 0 : -1;
            // Called directly because the property's change callback does not run when the new
            // index equals the old one. The new view models still need IsSelected, and the engine
            // needs a model from the new list.
            SelectHybrid(HybridsSelectedIndex);
        }

        private void SelectHybrid(int index)
        {
            // Any out-of-range index, -1 included, changes nothing. Otherwise the engine's
            // selection is set and exactly one view model is marked selected.
            if (index < 0 || index >= Hybrids.Count)
                return;
            mainModel.BrabevexModel.SelectedHybrid = Hybrids[index].Model;
            for (int i = 0; i < Hybrids.Count; i++)
                Hybrids[i].IsSelected = i == index;
        }

        private void RefreshVoiceDevices()
        {
            foreach (LineVM line in Lines)
            {
                // True only when the VSet exists and reports itself available; a missing VSet
                // gives false.
                line.VsetAvailable = mainModel.BrabevexModel.VSet?.IsAvailable == true;
                line.EvaluateButtonCanExecutes();
            }
            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Dials a number (from the directory) on the first idle line, on the desk's voice device.
        /// </summary>
        public void DialFromFreeLine(string number)
        {
            // The first line in engine order whose state is Idle is used.
            LineModel freeLine = mainModel.BrabevexModel.Lines.FirstOrDefault(l => l.State == LineModelState.Idle);
            // The cast gives both branches a common type. The headset is used in headset mode, and
            // the VSet otherwise.
            VoiceDevice device = UsbHeadsetMode ? (VoiceDevice)mainModel.BrabevexModel.USBHeadset : mainModel.BrabevexModel.VSet;
            // When there is no idle line, or no device, nothing is dialled and only a warning is
            // logged.
            if (freeLine == null || device == null)
            {
                Log.General.WriteWarning("Cannot dial {0}: no free line or no voice device.", number);
                return;
            }
            device.Dial(number, freeLine);
        }

        /// <summary>
        /// The line buttons' enabling depends on the user mode, so they are asked again.
        /// </summary>
        public void UserModeButtonCheck()
        {
            CommandManager.InvalidateRequerySuggested();
        }

        #endregion

        #region Call log, recordings and regional settings

        public void CallLogSelectedIndexChanged(CallLogVM callLog)
        {
            // Only records the selection; nothing else reacts to it here.
            SelectedCallLog = callLog;
        }

        /// <summary>
        /// The recordings filed against the calls in the call log.
        /// </summary>
        public void ShowRecordingManager()
        {
            // SourceCollection is the collection under the view, so recordings of calls hidden by
            // the view's filtering are included too. Every item is cast to CallLogVM.
            List<RecordingModel> recordings = CallLogList.CallLogsView.SourceCollection.Cast<CallLogVM>().SelectMany(c => c.Model.Recordings).ToList();
            new RecordingManager(new AudioRecordingManagerVM(recordings, mainModel.Config.TwentyFourHourClock)).Show();
        }

        public void ShowRegionalSettings()
        {
            // Keeps a single modeless regional-settings window; any earlier one is closed first.
            RegionalSettingsDialog?.Close();
            RegionalSettingsDialog = new RegionalSettings(this);
            RegionalSettingsDialog.Show();
        }

        #endregion

        /// <summary>
        /// Disposes the line and hybrid view models and closes both windows before disposing the
        /// engine model, then finishes with the base class.
        /// </summary>
        public override void Dispose()
        {
            foreach (LineVM line in Lines)
                line.Dispose();
            foreach (HybridVM hybrid in Hybrids)
                hybrid.Dispose();
            SettingsDialog?.Close();
            RegionalSettingsDialog?.Close();
            mainModel.Dispose();
            base.Dispose();
        }
    }
    /// <summary>
    /// Wraps recording models as display view models in the same order, using one clock format for
    /// all of them.
    /// </summary>
    public class RecordingListVM : ViewModelBase
    {
        public List<RecordingVM> Recordings
        {
            get { return (List<RecordingVM>)GetValue(RecordingsProperty); }
            set { SetValue(RecordingsProperty, value); }
        }

        public static readonly DependencyProperty RecordingsProperty =
        DependencyProperty.Register("Recordings", typeof(List<RecordingVM>), typeof(RecordingListVM));

        public RecordingListVM()
        {
        }

        public RecordingListVM(List<RecordingModel> recordingModelList, bool twentyFourClock)
            : this()
        {
            // The list is created before it is filled. It is a plain List, so the bound UI is not
            // notified of items added after it is set.
            Recordings = new List<RecordingVM>();

            recordingModelList.ForEach(rm =>
            {
                Recordings.Add(new RecordingVM(rm, twentyFourClock));
            });
        }
    }
    /// <summary>
    /// A read-only display form of one recording: where it is stored, its length, its start time
    /// and a command that starts the file.
    /// </summary>
    public class RecordingVM : ViewModelBase
    {
        public static readonly DependencyProperty LocalProperty =
            DependencyProperty.Register("Local", typeof(bool), typeof(RecordingVM), new PropertyMetadata(false));
        public bool Local
        {
            get { return (bool)GetValue(LocalProperty); }
            set { SetValue(LocalProperty, value); }
        }

        public static readonly DependencyProperty ClientNameProperty =
            DependencyProperty.Register("ClientName", typeof(string), typeof(RecordingVM), new PropertyMetadata(""));
        public string ClientName
        {
            get { return (string)GetValue(ClientNameProperty); }
            set { SetValue(ClientNameProperty, value); }
        }

        public static readonly DependencyProperty OpenFileCommandProperty =
            DependencyProperty.Register("OpenFileCommand", typeof(MvvmCommand), typeof(RecordingVM));
        public MvvmCommand OpenFileCommand
        {
            get { return (MvvmCommand)GetValue(OpenFileCommandProperty); }
            set { SetValue(OpenFileCommandProperty, value); }
        }

        public string FileLocation { get; set; }
        public string Length { get; set; }
        public string StartTimeString { get; set; }

        public RecordingVM()
        {
        }

        public RecordingVM(RecordingModel model, bool twentyFourClock)
        {
            Local = model.Local;
            FileLocation = model.FileLocation;
            ClientName = model.ClientName;
            // The length is in seconds and is shown as hours, minutes and seconds. For example,
            // 3725 gives 01:02:05. The hh part is the hours component only, so 90000 seconds (25
            // hours) shows as 01:00:00.
            Length = (TimeSpan.FromSeconds(model.Length)).ToString(@"hh\:mm\:ss");
            string ampm = model.StartTime.Hour >= 12 ? "PM" : "AM";
            // The 12-hour form pairs "hh:mm" with AM or PM taken from Hour. For example, 13:05
            // shows as "01:05 PM" and 00:30 as "12:30 AM".
            StartTimeString = twentyFourClock ? model.StartTime.ToString("HH:mm") : model.StartTime.ToString("hh:mm") + " " + ampm;
            OpenFileCommand = new MvvmCommand((param) =>
            {
                // FileLocation is read when the command runs, so a later change to the property is
                // honoured.
                System.Diagnostics.Process.Start(FileLocation);
            });
        }
    }
    /// <summary>
    /// Edits the regional dialling codes as text. LoadSettings fills the fields from a model, and
    /// SaveCommand checks them before writing them back to the engine's regional settings.
    /// </summary>
    public class RegionalSettingsVM : ViewModelBase
    {
        public string InternationalCode
        {
            get { return (string)GetValue(InternationalCodeProperty); }
            set { SetValue(InternationalCodeProperty, value); }
        }
        public static readonly DependencyProperty InternationalCodeProperty =
            DependencyProperty.Register("InternationalCode", typeof(string), typeof(RegionalSettingsVM), new PropertyMetadata(""));

        public string CountryCode
        {
            get { return (string)GetValue(CountryCodeProperty); }
            set { SetValue(CountryCodeProperty, value); }
        }
        public static readonly DependencyProperty CountryCodeProperty =
            DependencyProperty.Register("CountryCode", typeof(string), typeof(RegionalSettingsVM), new PropertyMetadata(""));

        public string AreaCode
        {
            get { return (string)GetValue(AreaCodeProperty); }
            set { SetValue(AreaCodeProperty, value); }
        }
        public static readonly DependencyProperty AreaCodeProperty =
            DependencyProperty.Register("AreaCode", typeof(string), typeof(RegionalSettingsVM), new PropertyMetadata(""));

        public string LongDistanceCode
        {
            get { return (string)GetValue(LongDistanceCodeProperty); }
            set { SetValue(LongDistanceCodeProperty, value); }
        }
        public static readonly DependencyProperty LongDistanceCodeProperty =
            DependencyProperty.Register("LongDistanceCode", typeof(string), typeof(RegionalSettingsVM), new PropertyMetadata(""));

        public string MinimumLookupLength
        {
            get { return (string)GetValue(MinimumLookupLengthProperty); }
            set { SetValue(MinimumLookupLengthProperty, value); }
        }
        public static readonly DependencyProperty MinimumLookupLengthProperty =
            DependencyProperty.Register("MinimumLookupLength", typeof(string), typeof(RegionalSettingsVM), new PropertyMetadata(""));

        public string Warning
        {
            get { return (string)GetValue(WarningProperty); }
            set { SetValue(WarningProperty, value); }
        }
        public static readonly DependencyProperty WarningProperty =
            DependencyProperty.Register("Warning", typeof(string), typeof(RegionalSettingsVM), new PropertyMetadata(""));

        public MvvmCommand SaveCommand
        {
            get { return (MvvmCommand)GetValue(SaveCommandProperty); }
            set { SetValue(SaveCommandProperty, value); }
        }
        public static readonly DependencyProperty SaveCommandProperty =
            DependencyProperty.Register("SaveCommand", typeof(MvvmCommand), typeof(RegionalSettingsVM));

        public MvvmCommand CloseCommand
        {
            get { return (MvvmCommand)GetValue(CloseCommandProperty); }
            set { SetValue(CloseCommandProperty, value); }
        }
        public static readonly DependencyProperty CloseCommandProperty =
            DependencyProperty.Register("CloseCommand", typeof(MvvmCommand), typeof(RegionalSettingsVM));

        /// <summary>
        /// Gives access to the engine model to save into and to the window to hide.
        /// </summary>
        AppVM _appVM;

        public RegionalSettingsVM(AppVM mainVM)
        {
            _appVM = mainVM;
            SetupCommands();
        }

        public void LoadSettings(RegionalInfoModel regionalSettingsModel)
        {
            this.InternationalCode = regionalSettingsModel.InternationalCode;
            this.CountryCode = regionalSettingsModel.CountryCode;
            this.LongDistanceCode = regionalSettingsModel.LongDistanceCode;
            this.AreaCode = regionalSettingsModel.AreaCode;
            // The number is turned into text so the field can be edited like the others.
            this.MinimumLookupLength = regionalSettingsModel.MinimumLookupLength.ToString();
        }

        private bool SaveSettings()
        {
            bool ret = true;
            // The four codes are written to the model before the length is parsed, so a failed
            // parse leaves them changed in memory but neither saved locally nor sent to the
            // server.
            _appVM.mainModel.RegionalSettingsModel.InternationalCode = this.InternationalCode;
            _appVM.mainModel.RegionalSettingsModel.CountryCode = this.CountryCode;
            _appVM.mainModel.RegionalSettingsModel.LongDistanceCode = this.LongDistanceCode;
            _appVM.mainModel.RegionalSettingsModel.AreaCode = this.AreaCode;
            int value;
            // ValidInput passes an empty length, because All over no characters is true, but
            // TryParse rejects it, and this branch then sets the warning. A digit string too large
            // for an int is rejected here in the same way.
            if (int.TryParse(this.MinimumLookupLength, out value))
            {
                _appVM.mainModel.RegionalSettingsModel.MinimumLookupLength = value;
                _appVM.mainModel.RegionalSettingsModel.SaveLocally();
                _appVM.mainModel.SaveRegionalSettingsToServer();
                Warning = "";
            }
            else
            {
                Warning = "Minimum look up length must be a number.";
                ret = false;
            }

            return ret;
        }

        private bool ValidInput()
        {
            // The fields are checked in a fixed order and only the first failure's message is
            // shown. An empty field passes, since All over no characters is true. Char.IsDigit
            // also accepts non-ASCII decimal digits.
            if (!InternationalCode.ToCharArray().All<char>(Char.IsDigit))
            {
                Warning = string.Format("International code '{0}' is not a number.", InternationalCode);
                return false;
            }
            if (!CountryCode.ToCharArray().All<char>(Char.IsDigit))
            {
                Warning = string.Format("Country code '{0}' is not a number.", CountryCode);
                return false;
            }
            if (!LongDistanceCode.ToCharArray().All<char>(Char.IsDigit))
            {
                Warning = string.Format("Long distance Code '{0}' is not a number.", LongDistanceCode);
                return false;
            }
            if (!AreaCode.ToCharArray().All<char>(Char.IsDigit))
            {
                Warning = string.Format("Area code '{0}' is not a number.", AreaCode);
                return false;
            }
            if (!MinimumLookupLength.ToCharArray().All<char>(Char.IsDigit))
            {
                Warning = string.Format("Minimum look up length '{0}' is not a number.", MinimumLookupLength);
                return false;
            }

            return true;

        }

        private void SetupCommands()
        {
            SaveCommand = new MvvmCommand((parameter) =>
            {
                // The window is hidden only when both validation and saving succeed; otherwise it
                // stays open showing Warning.
                if (ValidInput())
                {
                    if (SaveSettings())
                        _appVM.RegionalSettingsDialog.Visibility = Visibility.Collapsed;
                }
            });
            CloseCommand = new MvvmCommand((parameter) =>
            {
                // Hides the window without saving; the edited text stays in the fields.
                _appVM.RegionalSettingsDialog.Visibility = Visibility.Collapsed;
            });
        }
    }
    /// <summary>
    /// Keeps the schedule list, a view of it sorted by start time, and a draft ScheduleVM that
    /// backs the add form. Adding and deleting go through the engine model first.
    /// </summary>
    public class ScheduleManagerVM : ViewModelBase
    {
        public static readonly DependencyProperty ScheduleListProperty =
               DependencyProperty.Register("ScheduleList", typeof(ObservableCollection<ScheduleVM>), typeof(ScheduleManagerVM));
        public ObservableCollection<ScheduleVM> ScheduleList
        {
            get { return (ObservableCollection<ScheduleVM>)GetValue(ScheduleListProperty); }
            set { SetValue(ScheduleListProperty, value); }
        }

        public static readonly DependencyProperty ScheduleListViewProperty =
               DependencyProperty.Register("ScheduleListView", typeof(ListCollectionView), typeof(ScheduleManagerVM));
        public ListCollectionView ScheduleListView
        {
            get { return (ListCollectionView)GetValue(ScheduleListViewProperty); }
            set { SetValue(ScheduleListViewProperty, value); }
        }

        public static readonly DependencyProperty NewScheduleProperty =
               DependencyProperty.Register("NewSchedule", typeof(ScheduleVM), typeof(ScheduleManagerVM));
        public ScheduleVM NewSchedule
        {
            get { return (ScheduleVM)GetValue(NewScheduleProperty); }
            set { SetValue(NewScheduleProperty, value); }
        }

        public static readonly DependencyProperty AddScheduleCommandProperty =
               DependencyProperty.Register("AddScheduleCommand", typeof(MvvmCommand), typeof(ScheduleManagerVM));
        public MvvmCommand AddScheduleCommand
        {
            get { return (MvvmCommand)GetValue(AddScheduleCommandProperty); }
            set { SetValue(AddScheduleCommandProperty, value); }
        }

        /// <summary>
        /// A value of -1 means nothing is selected. SchedulerVM.Reset sets it back to -1.
        /// </summary>
        public static readonly DependencyProperty SelectedIndexProperty =
            DependencyProperty.Register("SelectedIndex", typeof(int), typeof(ScheduleManagerVM),
            new PropertyMetadata(-1,(s,e) => { }));
        public int SelectedIndex
        {
            get { return (int)GetValue(SelectedIndexProperty); }
            set { SetValue(SelectedIndexProperty, value); }
        }

        private static readonly DependencyProperty MainVMProperty =
            DependencyProperty.Register("MainVM", typeof(AppVM), typeof(ScheduleManagerVM));
        AppVM MainVM
        {
            get { return (AppVM)GetValue(MainVMProperty); }
            set { SetValue(MainVMProperty, value); }
        }

        /// <summary>
        /// True until the first batch of schedules arrives through SchedulerVM.Add, and set back to
        /// true by SchedulerVM.Reset.
        /// </summary>
        public static readonly DependencyProperty WaitingForSchedulesProperty =
            DependencyProperty.Register("WaitingForSchedules", typeof(bool), typeof(ScheduleManagerVM),
            new PropertyMetadata(true));
        public bool WaitingForSchedules
        {
            get { return (bool)GetValue(WaitingForSchedulesProperty); }
            set { SetValue(WaitingForSchedulesProperty, value); }
        }

        public static readonly DependencyProperty DeleteCommandProperty =
            DependencyProperty.Register("DeleteCommand", typeof(MvvmCommand), typeof(ScheduleManagerVM));
        public MvvmCommand DeleteCommand
        {
            get { return (MvvmCommand)GetValue(DeleteCommandProperty); }
            set { SetValue(DeleteCommandProperty, value); }
        }

        public static readonly DependencyProperty TwentyFourHourModeProperty =
             DependencyProperty.Register("TwentyFourHourMode", typeof(bool), typeof(ScheduleManagerVM), new PropertyMetadata(false));

        public bool TwentyFourHourMode
        {
            get { return (bool)GetValue(TwentyFourHourModeProperty); }
            set { SetValue(TwentyFourHourModeProperty, value); }
        }

        public ScheduleManagerVM()
        {

        }

        public ScheduleManagerVM(AppVM mainVM, bool TwentyFourHours)
        {
            this.TwentyFourHourMode = TwentyFourHours;
            this.MainVM = mainVM;
            ScheduleList = new ObservableCollection<ScheduleVM>();
            ScheduleListView = new ListCollectionView(ScheduleList);
            // The view sorts by StartTime, so items added to ScheduleList appear in time order in
            // any binding to the view, whatever order they were added in.
            ScheduleListView.SortDescriptions.Add(new SortDescription("StartTime", ListSortDirection.Ascending));
            // The draft has no ID and an empty model. It is reused for every addition.
            NewSchedule = new ScheduleVM();
            SetupCommands();
        }

        private void SetupCommands()
        {
            AddScheduleCommand = new MvvmCommand(
                    (parameter) =>
                    {
                        AddSchedule();
                    }
                    , (parameter2) =>
                    {
                        return true;
                    });

            // Only a ScheduleVM parameter deletes anything; any other parameter is ignored.
            DeleteCommand = new MvvmCommand(
                (parameter) =>
                {
                    if (parameter is ScheduleVM)
                        DeleteSchedule((ScheduleVM)parameter);

                }
                , (parameter2) => {
                    // Always executable. When the parameter is itself an MvvmCommand, its
                    // IsButtonEnabled is also set to true.
                    bool ret = true;
                    MvvmCommand temp = parameter2 as MvvmCommand;
                    if (temp != null)
                        temp.IsButtonEnabled = ret;
                    return ret;
                });
        }

        private async void AddSchedule()
        {
            // An empty name adds nothing.
            if (NewSchedule.ScheduleName.Length > 0)
            {
                // A time already past today moves to the next day. For example, at 14:00 a chosen
                // 09:30 becomes 09:30 tomorrow.
                if (NewSchedule.StartTime < DateTime.Now)
                    NewSchedule.StartTime = NewSchedule.StartTime.AddDays(1);
                NewSchedule.Model.ScheduleName = NewSchedule.ScheduleName;
                // Only whole seconds are removed: 09:30:45 is stored as 09:30:00, while any
                // milliseconds remain.
                NewSchedule.Model.StartTime = (NewSchedule.StartTime.Subtract(new TimeSpan(0, 0, NewSchedule.StartTime.Second)));
                NewSchedule.Model.Repeat = NewSchedule.Repeat;
                // The engine returns the new entry's id, or null. On null the list is unchanged
                // and the draft is kept as entered.
                int? result = await MainVM.mainModel.AddScheduleEntry(NewSchedule.Model);
                if (result != null)
                {
                    int iD = (int)result;
                    // The list gets a fresh model carrying the returned id, then the draft's name
                    // and repeat flag are cleared; its start time is kept. The scheduler's next
                    // schedule is then worked out again.
                    ScheduleList.Add(new ScheduleVM(
                        new ScheduleModel(iD, NewSchedule.Model.StartTime, NewSchedule.Model.ScheduleName, NewSchedule.Model.Repeat), TwentyFourHourMode));
                    NewSchedule.ScheduleName = "";
                    NewSchedule.Repeat = false;
                    MainVM.Scheduler.RefreshNextSchedule();
                }
            }
        }

        private async void DeleteSchedule(ScheduleVM scheduleVM)
        {
            // The entry leaves the list only after the engine reports that the delete succeeded.
            bool result = await MainVM.mainModel.DeleteScheduleEntry(scheduleVM.Model);
            if (result)
            {
                ScheduleList.Remove(scheduleVM);
                MainVM.Scheduler.RefreshNextSchedule();
            }
        }

        public void ResetAddSchedule()
        {
            // Run each time the schedule manager is opened, so the draft starts five minutes from
            // now.
            NewSchedule.StartTime = DateTime.Now.AddMinutes(5);
        }
    }
    /// <summary>
    /// Shows the clock and the next schedule's state. A one-second timer recomputes both, and cloud
    /// events add or remove schedules through Add and Remove.
    /// </summary>
    public class SchedulerVM : ViewModelBase
    {
        public static readonly DependencyProperty ClockTimeProperty =
       DependencyProperty.Register("ClockTime", typeof(TimeSpan), typeof(SchedulerVM), new PropertyMetadata(DateTime.Now.TimeOfDay));
        public TimeSpan ClockTime
        {
            get { return (TimeSpan)GetValue(ClockTimeProperty); }
            set { SetValue(ClockTimeProperty, value); }
        }

        public static readonly DependencyProperty ScheduleTimeProperty =
              DependencyProperty.Register("ScheduleTime", typeof(TimeSpan), typeof(SchedulerVM), new PropertyMetadata(TimeSpan.MinValue));
        public TimeSpan ScheduleTime
        {
            get { return (TimeSpan)GetValue(ScheduleTimeProperty); }
            set { SetValue(ScheduleTimeProperty, value); }
        }

        public static readonly DependencyProperty ShowScheduleManagerProperty =
               DependencyProperty.Register("ShowScheduleManager", typeof(bool), typeof(SchedulerVM), new PropertyMetadata(false));
        public bool ShowScheduleManager
        {
            get { return (bool)GetValue(ShowScheduleManagerProperty); }
            set { SetValue(ShowScheduleManagerProperty, value); }
        }

        public static readonly DependencyProperty NextScheduleProperty =
               DependencyProperty.Register("NextSchedule", typeof(ScheduleModel), typeof(SchedulerVM));
        public ScheduleModel NextSchedule
        {
            get { return (ScheduleModel)GetValue(NextScheduleProperty); }
            set { SetValue(NextScheduleProperty, value); }
        }

        public static readonly DependencyProperty ScheduleManagerProperty =
              DependencyProperty.Register("ScheduleManager", typeof(ScheduleManagerVM), typeof(SchedulerVM));
        public ScheduleManagerVM ScheduleManager
        {
            get { return (ScheduleManagerVM)GetValue(ScheduleManagerProperty); }
            set { SetValue(ScheduleManagerProperty, value); }
        }

        public static readonly DependencyProperty NextScheduleStateProperty =
              DependencyProperty.Register("NextScheduleState", typeof(ScheduleState), typeof(SchedulerVM), new PropertyMetadata(ScheduleState.None));
        public ScheduleState NextScheduleState
        {
            get { return (ScheduleState)GetValue(NextScheduleStateProperty); }
            set { SetValue(NextScheduleStateProperty, value); }
        }

        public static readonly DependencyProperty TimeClockVMProperty =
         DependencyProperty.Register("TimeClockVM", typeof(DigitalClockVM), typeof(SchedulerVM));
        public DigitalClockVM TimeClockVM
        {
            get { return (DigitalClockVM)GetValue(TimeClockVMProperty); }
            set { SetValue(TimeClockVMProperty, value); }
        }

        public static readonly DependencyProperty showScheduleManagerCommandProperty =
              DependencyProperty.Register("showScheduleManagerCommand", typeof(MvvmCommand), typeof(SchedulerVM));
        public MvvmCommand showScheduleManagerCommand
        {
            get { return (MvvmCommand)GetValue(showScheduleManagerCommandProperty); }
            set { SetValue(showScheduleManagerCommandProperty, value); }
        }

        public static readonly DependencyProperty AmPmDesignationProperty =
               DependencyProperty.Register("AmPmDesignation", typeof(string), typeof(SchedulerVM), new PropertyMetadata("AM"));
        public string AmPmDesignation
        {
            get { return (string)GetValue(AmPmDesignationProperty); }
            set { SetValue(AmPmDesignationProperty, value); }
        }

        public static readonly DependencyProperty TwentyFourHourModeProperty =
             DependencyProperty.Register("TwentyFourHourMode", typeof(bool), typeof(SchedulerVM), new PropertyMetadata(false));

        public bool TwentyFourHourMode
        {
            get { return (bool)GetValue(TwentyFourHourModeProperty); }
            set { SetValue(TwentyFourHourModeProperty, value); }
        }

        DispatcherTimer _clockTimer;

        /// <summary>
        /// Builds only the clock view model and starts no timer, so Scheduling never runs on such
        /// an instance.
        /// </summary>
        public SchedulerVM()
        {
            TimeClockVM = new DigitalClockVM();
        }

        public SchedulerVM(AppVM mainVM)
        {
            TwentyFourHourMode = mainVM.mainModel.Config.TwentyFourHourClock;
            TimeClockVM = new DigitalClockVM();
            ScheduleManager = new ScheduleManagerVM(mainVM,TwentyFourHourMode);
            NextSchedule = new ScheduleModel();
            // SystemIdle priority means a tick runs only when the dispatcher has nothing else to
            // do, so under load the display can update late.
            _clockTimer = new DispatcherTimer(DispatcherPriority.SystemIdle);
            _clockTimer.Interval = new TimeSpan(0, 0, 0, 1);
            _clockTimer.Tick += _clockTimer_Tick;
            _clockTimer.Start();

            showScheduleManagerCommand = new MvvmCommand(
                    (parameter) =>
                    {
                        // Opening the manager only resets the draft's start time.
                        ScheduleManager.ResetAddSchedule();
                    }
                    , (parameter2) =>
                    {
                        return true;
                    });
        }

        private void _clockTimer_Tick(object sender, EventArgs e)
        {
            Scheduling();
        }

        /// <summary>
        /// Runs every second. It updates the clock and AM/PM, then classifies how far away the next
        /// schedule is.
        /// </summary>
        private void Scheduling()
        {
            ClockTime = DateTime.Now.TimeOfDay;
            TimeSpan nextSchedule;
            TimeSpan hCTime = new TimeSpan();
            hCTime = ClockTime;
            AmPmDesignation = hCTime.Hours < 12 ? "AM" : "PM";
            // A NextSchedule without an ID, as FindNext returns when nothing lies ahead, gives the
            // state None.
            if (NextSchedule.ID != null)
            {

                nextSchedule = NextSchedule.StartTime.Subtract(DateTime.Now);
                if (nextSchedule.TotalMinutes > 0)
                {
                    // For example, 5 minutes 30 seconds ahead gives Countdown showing 00:05:30, 40
                    // seconds ahead gives Imminent, 25 minutes ahead gives Next showing the start
                    // time of day, and 60 minutes or more gives None with ScheduleTime left as it
                    // was.
                    if (nextSchedule.TotalMinutes < 10 && nextSchedule.TotalMinutes >= 1)
                    {
                        ScheduleTime = nextSchedule;
                        NextScheduleState = ScheduleState.Countdown;
                    }
                    else if (nextSchedule.TotalMinutes < 1)
                    {
                        ScheduleTime = nextSchedule;
                        NextScheduleState = ScheduleState.Imminent;
                    }
                    else if (nextSchedule.TotalMinutes < 60)
                    {
                        ScheduleTime = NextSchedule.StartTime.TimeOfDay;
                        NextScheduleState = ScheduleState.Next;
                    }
                    else
                    {
                        NextScheduleState = ScheduleState.None;
                    }
                }
                else
                {
                    //during event for first 3 seconds "NOW" shows
                    //For 30 seconds (no more) program shows "PAST" 
                    //Past 30 seconds finds next schedule event
                    if (nextSchedule.TotalSeconds > -3)
                    {
                        NextScheduleState = ScheduleState.Now;
                        hCTime = new TimeSpan();
                        ScheduleTime = hCTime;
                    }
                    else if (nextSchedule.TotalSeconds > -30)
                    {
                        NextScheduleState = ScheduleState.Past;
                        hCTime = new TimeSpan();
                        ScheduleTime = hCTime;
                    }
                    else
                    {
                        NextSchedule = FindNext();
                        NextScheduleState = ScheduleState.None;
                    }
                }

            }
            else
                NextScheduleState = ScheduleState.None;
        }

        /// <summary>
        /// Empties the list, clears the selection and marks the manager as waiting for the next
        /// batch of schedules.
        /// </summary>
        internal void Reset()
        {
            ScheduleManager.ScheduleList.Clear();
            ScheduleManager.SelectedIndex = -1;
            ScheduleManager.WaitingForSchedules = true;
        }

        public void Add(List<ScheduleModel> list)
        {
            // Appends each schedule in the order given. WaitingForSchedules becomes false even for
            // an empty list, and the next schedule is recomputed.
            list.ForEach(schedule => { 
                ScheduleManager.ScheduleList.Add(new ScheduleVM(schedule, TwentyFourHourMode));
            });
            ScheduleManager.WaitingForSchedules = false;
            NextSchedule = FindNext(); 
        }

        public void RefreshNextSchedule()
        {
            NextSchedule = FindNext();
        }
        
        /// <summary>
        /// Only schedules strictly in the future are considered, so ordering by distance gives the
        /// earliest one. Of equal start times the first in list order wins. With no candidate an
        /// empty model is returned.
        /// </summary>
        private ScheduleModel FindNext()
        {
            DateTime now = DateTime.Now;
            var nextSchedule = from s in ScheduleManager.ScheduleList
                               where s.StartTime > now
                                orderby Math.Abs((s.StartTime - now).Ticks) ascending
                                select s;
            ScheduleVM nextVM = nextSchedule.FirstOrDefault<ScheduleVM>();
            if (nextVM == null)
                return new ScheduleModel();
            else
                return nextVM.Model;
        }

        public void Remove(int scheduleID)
        {
            // An unknown ID is ignored. SingleOrDefault throws if two items share the ID.
            ScheduleVM scheduleToRemove = ScheduleManager.ScheduleList.SingleOrDefault<ScheduleVM>(s => s.ID == scheduleID);
            if (scheduleToRemove != null)
            {
                if (ScheduleManager.ScheduleList.Remove(scheduleToRemove))
                {
                    // A successful removal is logged and the next schedule is recomputed.
                    VelroTo.Common.Log.General.WriteVerbose(string.Format("Schedule {0} at time {1} with ID {2} has been removed as was deleted by another client", scheduleToRemove.Model.ScheduleName,
                               scheduleToRemove.Model.StartTime.ToShortTimeString(), scheduleToRemove.Model.ID));
                    RefreshNextSchedule();
                }
            }
        }
    }
    /// <summary>
    /// Shows one schedule. Its ID, start time, name and repeat flag are copied from the model when
    /// it is built, and Model keeps the same object.
    /// </summary>
    public class ScheduleVM : ViewModelBase
    {
        public static readonly DependencyProperty IDProperty =
               DependencyProperty.Register("ID", typeof(int?), typeof(ScheduleVM));
        public int? ID
        {
            get { return (int?)GetValue(IDProperty); }
            set { SetValue(IDProperty, value); }
        }

        public static readonly DependencyProperty StartTimeProperty =
              DependencyProperty.Register("StartTime", typeof(DateTime), typeof(ScheduleVM), new PropertyMetadata(DateTime.Now.AddMinutes(5),
                  (s, e) => { }));
        public DateTime StartTime
        {
            get { return (DateTime)GetValue(StartTimeProperty); }
            set { SetValue(StartTimeProperty, value); }
        }

        public static readonly DependencyProperty StartTimeStringProperty =
              DependencyProperty.Register("StartTimeString", typeof(string), typeof(ScheduleVM), new PropertyMetadata(""));
        public string StartTimeString
        {
            get { return (string)GetValue(StartTimeStringProperty); }
            set { SetValue(StartTimeStringProperty, value); }
        }

        public static readonly DependencyProperty ScheduleNameProperty =
             DependencyProperty.Register("ScheduleName", typeof(string), typeof(ScheduleVM), new PropertyMetadata(""));
        public string ScheduleName
        {
            get { return (string)GetValue(ScheduleNameProperty); }
            set { SetValue(ScheduleNameProperty, value); }
        }

        public static readonly DependencyProperty RepeatProperty =
              DependencyProperty.Register("Repeat", typeof(bool), typeof(ScheduleVM), new PropertyMetadata(false));
        public bool Repeat
        {
            get { return (bool)GetValue(RepeatProperty); }
            set { SetValue(RepeatProperty, value); }
        }

        public static readonly DependencyProperty PastEventProperty =
             DependencyProperty.Register("PastEvent", typeof(bool), typeof(ScheduleVM), new PropertyMetadata(false));
        public bool PastEvent
        {
            get { return (bool)GetValue(PastEventProperty); }
            set { SetValue(PastEventProperty, value); }
        }

        public static readonly DependencyProperty TwentyFourHourModeProperty =
                  DependencyProperty.Register("TwentyFourHourMode", typeof(bool), typeof(ScheduleVM), new PropertyMetadata(false));

        public bool TwentyFourHourMode
        {
            get { return (bool)GetValue(TwentyFourHourModeProperty); }
            set { SetValue(TwentyFourHourModeProperty, value); }
        }
        public ScheduleModel Model {get;set;}

        //Empty constructor for blend
        public ScheduleVM()
        {
            ID = null;
            ScheduleName = "";
            Repeat = false;
            Model = new ScheduleModel();
        }

        public ScheduleVM(ScheduleModel model, bool TwentyFourHourMode)
        {
            // The model must carry an ID; Value on a null ID throws InvalidOperationException.
            ID = model.ID.Value;
            StartTime = model.StartTime;
            ScheduleName = model.ScheduleName;
            Repeat = model.Repeat;
            Model = model;
            // Computed once here, against the time of construction, and not updated as time
            // passes.
            PastEvent = StartTime < DateTime.Now;
            this.TwentyFourHourMode = TwentyFourHourMode;
            string ampm = StartTime.Hour >= 12 ? "PM" : "AM";
            // Uses the same format rule as RecordingVM: 24-hour "HH:mm", or "hh:mm" followed by AM
            // or PM.
            StartTimeString = TwentyFourHourMode ? StartTime.ToString("HH:mm") : StartTime.ToString("hh:mm") + " " + ampm;
        }

    }
}
