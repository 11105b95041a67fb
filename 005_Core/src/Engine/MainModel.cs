using Core.Brabevex;
using Core.Cloud;
using Core.Model;
using Core.Tools;
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using VelroTo.Common;
using XScreenCloud.DTO;

namespace Core.Engine
{
    /// <summary>
    /// The model the program holds. It makes Core's pieces from the INI (settings, regional
    /// numbers, the phone system, chat, the cloud client), keeps the licence the cloud grants, and
    /// joins the phone system's events to the cloud: ended calls and their recordings are sent, a
    /// new caller's number is looked up, log requests are answered, and on connecting the regional
    /// settings and the release are checked.
    /// </summary>
    public class MainModel : IDisposable
    {
        public ConfigModel Config { get; private set; }
        public SettingsModel Settings { get; private set; }
        public RegionalInfoModel RegionalSettingsModel { get; private set; }
        public BrabevexModel BrabevexModel { get; private set; }
        public ChatModel Chat { get; private set; }
        public SignalR CloudCommunication { get; private set; }

        /// <summary>
        /// None until a sign-in succeeds; the voice device, the schedules and the program's Lite
        /// limits follow it.
        /// </summary>
        public LicenseType License { get; private set; }

        /// <summary>
        /// The release the cloud offers, from the version check made on connecting.
        /// </summary>
        public ReleaseInfoModel Release { get; private set; }

        public event EventHandler ReleaseChecked;

        /// <summary>
        /// The version the cloud is told: the INI's [testing] VersionOverride, else the program's.
        /// </summary>
        public Version ClientVersion
        {
            get { return Config.VersionOverride ?? Config.ClientVersion; }
        }

        /// <summary>
        /// Connects to the phone system the INI names. Studio and show are chosen afterwards with
        /// ChangeStudio and ChangeShow.
        /// </summary>
        public MainModel()
        {
            Config = new ConfigModel();
            Settings = new SettingsModel();
            RegionalSettingsModel = new RegionalInfoModel(Config);
            License = LicenseType.None;

            CloudCommunication = new SignalR(Config.Server);
            CloudCommunication.ConnectedAndReadyReceived += CloudCommunication_ConnectedAndReady;
            CloudCommunication.LogRequestedReceived += CloudCommunication_LogRequested;

            IPAddress unit;
            if (!IPAddress.TryParse(Config.VxIPAddress, out unit))
            {
                throw new ApplicationException($"Phone system address '{Config.VxIPAddress}' is not valid.");
            }
            BrabevexModel = new BrabevexModel(new ConnectionInfo(unit, Config.VxPort, Config.VxUsername, Config.VxPassword), Settings);
            BrabevexModel.CallLogPendingSave += BrabevexModel_CallLogPendingSave;
            BrabevexModel.PhoneNumberChanged += BrabevexModel_PhoneNumberChanged;
            Chat = new ChatModel(BrabevexModel);
        }

        /// <summary>
        /// Selects the studio and brings its lines, hybrids, voice device and chat presence up.
        /// </summary>
        public bool ChangeStudio(int studioID)
        {
            if (!BrabevexModel.ChangeActiveStudio(studioID))
                return false;
            BrabevexModel.RefreshLineStates();
            BrabevexModel.RefreshStudioHybrids(Settings.AutoRecord ? RecordingMode.Automatic : RecordingMode.Manual);
            UpdateVoiceDevice();
            BrabevexModel.BroadcastSignIn();
            return true;
        }

        public bool ChangeShow(int showID)
        {
            return BrabevexModel.ChangeShow(showID);
        }

        #region Sign-in and licence

        /// <summary>
        /// Signs in again with the token stored by an earlier sign-in; with none stored the result
        /// is BadLogin, so the program asks for the account.
        /// </summary>
        public LoginResponse SignIn()
        {
            if (string.IsNullOrEmpty(Config.SecureToken))
                return new LoginResponse { LoginState = LoginState.BadLogin };
            LoginResponse response = CloudCommunication.AuthenticateToken(Settings.ClientMac, Settings.OtherClientMacs, BrabevexModel.BrabevexMac, Config.SecureToken);
            SignedIn(response);
            return response;
        }

        /// <summary>
        /// Takes a sign-in's result (the token sign-in above, or the account dialog's
        /// registration): on success the token and licence are stored, the licence is applied and
        /// the cloud is connected. Anything else leaves the program unlicensed and offline.
        /// </summary>
        public void SignedIn(LoginResponse response)
        {
            if (response.LoginState != LoginState.Success)
            {
                Log.General.WriteWarning("Not signed in to the cloud ({0}). {1}", response.LoginState, response.ServerFeedback);
                return;
            }
            if (!string.IsNullOrEmpty(response.SecureToken))
                Config.SecureToken = response.SecureToken;
            Config.SecureLicense = response.LicenseInfo.SecureLicense;
            License = response.LicenseInfo.Type;
            UpdateVoiceDevice();
            Connect();
        }

        /// <summary>
        /// Connects the cloud client with this desk's details and the licence held.
        /// </summary>
        public void Connect()
        {
            CloudCommunication.ConnectAsync(Settings.ClientMac, ClientVersion, BrabevexModel.BrabevexMac, BrabevexModel.Firmware,
                BrabevexModel.SystemType.ToString(), BrabevexModel.ConnectionDetails.IPAddress.ToString(),
                BrabevexModel.StudioName, BrabevexModel.ShowName, Config.SecureToken, License);
        }

        /// <summary>
        /// The USB headset when the licence is above Lite and it is enabled, else the desk phone.
        /// </summary>
        public void UpdateVoiceDevice()
        {
            BrabevexModel.UpdateVoiceDevice(License);
        }

        #endregion

        #region Directory, schedule and regional settings

        public Task<int?> AddDirectoryEntry(DirectoryEntryModel entry)
        {
            return CloudCommunication.AddDirectoryEntry(entry.DTO());
        }

        public Task<bool> DeleteDirectoryEntry(DirectoryEntryModel entry)
        {
            return CloudCommunication.DeleteDirectoryEntry(entry.DTO());
        }

        public Task<int?> AddScheduleEntry(ScheduleModel schedule)
        {
            return CloudCommunication.AddScheduleEntry(schedule.DTO(BrabevexModel.BrabevexMac, BrabevexModel.StudioName, BrabevexModel.ShowName));
        }

        public Task<bool> DeleteScheduleEntry(ScheduleModel schedule)
        {
            return CloudCommunication.DeleteScheduleEntry(schedule);
        }

        public void SaveRegionalSettingsToServer()
        {
            RegionalInfoDTO dto = RegionalSettingsModel.GetDTO();
            dto.WindowsRegionCode = RegionInfo.CurrentRegion.TwoLetterISORegionName;
            CloudCommunication.SetRegionalData(dto);
        }

        #endregion

        #region Recordings and updates

        /// <summary>
        /// Deletes the raw audio an earlier run left in the recording folder (a recorder turns it
        /// into a WAV file when it stops); finished recordings stay.
        /// </summary>
        public void RecordingCleanUp()
        {
            if (!Directory.Exists(Settings.RecordingFolder))
                return;
            foreach (string leftOver in Directory.GetFiles(Settings.RecordingFolder, "*.pcm"))
            {
                Log.General.WriteLine("Deleting unfinished recording {0}", leftOver);
                File.Delete(leftOver);
            }
        }

        /// <summary>
        /// Downloads the release's installer and hands its version to the updater program.
        /// </summary>
        public async Task<bool> InstallRelease(ReleaseModel release)
        {
            string installer = await CloudCommunication.DownloadInstaller(release, Settings.ClientMac);
            return installer.Length > 0 && new UpdaterComms().RequestUpdate(release.Version);
        }

        #endregion

        #region Events joined to the cloud

        /// <summary>
        /// A finished call goes to the call log, with the recordings made of it.
        /// </summary>
        private async void BrabevexModel_CallLogPendingSave(object sender, CallLogDTOArgs e)
        {
            foreach (PhoneCallRecordDTO call in e.CallLogs)
                await CloudCommunication.SendCallLog(call);
        }

        /// <summary>
        /// A new caller's number is looked up, and what the cloud knows of earlier calls is shown
        /// on the line.
        /// </summary>
        private async void BrabevexModel_PhoneNumberChanged(object sender, PhoneNumberArg e)
        {
            if (e.Number.Length < RegionalSettingsModel.MinimumLookupLength)
                return;
            string fullNumber = RegionalSettingsModel.GetFullNumber(e.Number);
            CallerDetailsDTO caller = await CloudCommunication.LookupCallerInfo(fullNumber, true, RegionalSettingsModel.InternationalNumber(fullNumber));
            // The line as it is now: each of its events replaces the model's snapshot of it.
            if (e.LinePosition >= BrabevexModel.Lines.Count)
                return;
            LineModel line = BrabevexModel.Lines[e.LinePosition];
            if (caller.LastPhoneCall?.PhoneCallRecordID != null)
                line.CallerStats = new CallerStatsModel(caller.LastPhoneCall.StartTimeUTC.ToLocalTime(), caller.TotalCalls, caller.Last7Days);
            if (line.CallDetails.Location.Length == 0 && !string.IsNullOrEmpty(caller.Location))
                line.CallDetails.Location = caller.Location;
            BrabevexModel.RaiseRefreshALineChange(line);
        }

        /// <summary>
        /// The cloud asked for this desk's logs: the verbosity is raised as asked and the lines
        /// it wants are sent.
        /// </summary>
        private void CloudCommunication_LogRequested(object sender, ClientLogRequestDetailsDTOArgs e)
        {
            if (e.LogsRequested == null)
                return;
            Logging.SetLoggingVerbosity(e.LogsRequested.LogsRequested);
            CloudCommunication.SendLogs(Settings.ClientMac, Logging.GetLogs(e.LogsRequested));
        }

        /// <summary>
        /// On connecting, regional settings not made here are fetched, and the release is checked.
        /// </summary>
        private async void CloudCommunication_ConnectedAndReady(object sender, EventArgs e)
        {
            string region = RegionInfo.CurrentRegion.TwoLetterISORegionName;
            if (!RegionalSettingsModel.IsConfigured(region))
            {
                RegionalInfoDTO regional = await CloudCommunication.GetRegionalData(region);
                if (regional.HasValues())
                    RegionalSettingsModel.SetDTO(regional);
            }
            Release = CloudCommunication.CheckClientVersion(Settings.ClientMac, ClientVersion, BrabevexModel.BrabevexMac);
            ReleaseChecked?.Invoke(this, EventArgs.Empty);
        }

        #endregion

        public void Dispose()
        {
            CloudCommunication.Disconnect();
            BrabevexModel.Dispose();
        }
    }
}
