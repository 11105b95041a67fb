using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Core.Engine;
using Core.Model;
using XScreenCloud.DTO;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// The engine made as the program makes it, on an INI that points at the unit stand-in and at
    /// the cloud stand-in ("[account] server=LOCAL"). The cloud never grants a licence, so the
    /// program's sign-in is refused and the tests connect the engine's cloud client themselves
    /// with the cookie its sign-in got.
    /// </summary>
    public class EngineTests : UnitFixture
    {
        private const string User = "desk@example.org", Password = "on-air";
        private readonly CloudService.CloudService _cloud;
        private readonly Updater.Updater _updater = new Updater.Updater();
        private readonly string _installer = Path.GetTempFileName();
        private readonly List<MainModel> _engines = new List<MainModel>();

        public EngineTests() : base("127.0.0.14")
        {
            File.WriteAllBytes(_installer, new byte[] { 0x4D, 0x5A, 1, 2 });
            _cloud = new CloudService.CloudService(User, Password, "2.2.0.0", _installer);
            // Written to the INI as the settings dialogs do, for the engine to read.
            new ConfigModel { VxIPAddress = Address.ToString(), Server = Cloud.ServerType.LOCAL, SecureToken = "",
                CountryCode = "", AreaCode = "", EnableUSBHeadset = true };
            new IniFile(Path.Combine(ProgramFolder, "xscreen2.ini")).Write("testing", "VersionOverride", "2.1.0.0");
        }

        /// <summary>
        /// Fails the test at once if either the studio or the show change is refused.
        /// </summary>
        private MainModel Start()
        {
            var engine = new MainModel();
            _engines.Add(engine);
            Assert.True(engine.ChangeStudio(1));
            Assert.True(engine.ChangeShow(1));
            return engine;
        }

        /// <summary>The account dialog's sign-in (AccountDetailsVM): registration with the cloud.</summary>
        private LoginResponse Register(MainModel engine, string password) =>
            engine.CloudCommunication.RegisterUser(User, password, engine.Settings.ClientMac, engine.Settings.OtherClientMacs,
                engine.ClientVersion, engine.BrabevexModel.BrabevexMac, engine.BrabevexModel.Firmware, engine.BrabevexModel.SystemType,
                "Desk unit", engine.BrabevexModel.StudioName, engine.BrabevexModel.ShowName, Address.ToString());

        /// <summary>Connects the engine's cloud client behind the refused licence and waits until it is ready.</summary>
        private MainModel Online(MainModel engine)
        {
            // The handler is attached before Register and Connect so that a ready signal raised
            // during either call is not lost.
            var ready = new ManualResetEventSlim();
            engine.CloudCommunication.ConnectedAndReadyReceived += (s, e) => ready.Set();
            // The right password still yields InvalidResponse because the cloud grants no licence;
            // the call is made for the cookie it leaves in the cloud client, which Connect then
            // uses.
            Assert.Equal(LoginState.InvalidResponse, Register(engine, Password).LoginState);
            engine.Connect();
            Assert.True(ready.Wait(TimeSpan.FromSeconds(15)), "not ready");
            return engine;
        }

        [Fact]
        public void StartsOnTheStandInsAndAgainAfterDispose()
        {
            for (int start = 0; start < 2; start++)
                using (var engine = new MainModel())
                {
                    var showChanged = new ManualResetEventSlim();
                    // The handler is attached before ChangeShow so this pass's show change is
                    // caught; the 10 s wait bounds the asynchronous show load.
                    engine.BrabevexModel.ShowChanged += (s, e) => showChanged.Set();
                    Assert.True(engine.ChangeStudio(1));
                    Assert.True(engine.ChangeShow(2));
                    Assert.True(showChanged.Wait(10000));
                    Assert.Equal(new[] { "Studio A", "Drive Time" }, new[] { engine.BrabevexModel.StudioName, engine.BrabevexModel.ShowName });
                    Assert.Equal(2, engine.BrabevexModel.Lines.Count);
                    // The rebuilt hybrids still let the screener record.
                    Assert.All(engine.BrabevexModel.Hybrids, h => Assert.Equal(RecordingMode.Manual, h.AllowRecording));
                }
        }

        [Fact]
        public void SignInIsRefusedWithoutALicenceAndTheDeskPhoneStays()
        {
            MainModel engine = Start();
            // No secure token is stored yet, because the constructor wrote an empty one, so SignIn
            // is expected to report BadLogin.
            Assert.Equal(LoginState.BadLogin, engine.SignIn().LoginState);
            LoginResponse wrong = Register(engine, "wrong");
            engine.SignedIn(wrong);
            Assert.Equal(LoginState.BadLogin, wrong.LoginState);
            LoginResponse unlicensed = Register(engine, Password);
            engine.SignedIn(unlicensed);
            Assert.Equal(LoginState.InvalidResponse, unlicensed.LoginState);

            // The token the cloud handed out signs in, and is refused all the same for want of a licence.
            engine.Config.SecureToken = _cloud.Tokens.First();
            Assert.Equal(LoginState.InvalidResponse, engine.SignIn().LoginState);
            // After every refusal no licence is recorded, and although EnableUSBHeadset was
            // written true, no USB headset is created while the licence is None.
            Assert.Equal(LicenseType.None, engine.License);
            Assert.Equal("", engine.Config.SecureLicense);
            Assert.False(engine.CloudCommunication.Connected);
            Assert.Null(engine.BrabevexModel.USBHeadset);
        }

        [Fact]
        public void EndedCallsAreLoggedAndCallersLookedUp()
        {
            MainModel engine = Online(Start());

            // Caller details are typed in while the line rings, the line is taken on air with
            // TakeOnAir(1), and the far end hangs up; the ended call must then reach the cloud as
            // one record carrying that name, location and OnAir flag.
            FarEnd("ring studio.line#1 remote=\"5551234\"");
            WaitFor(() => engine.BrabevexModel.Lines[0].State == LineModelState.RingingIn, "ringing");
            engine.BrabevexModel.Lines[0].CallDetails.Name = "Bob";
            engine.BrabevexModel.Lines[0].CallDetails.Location = "Leeds";
            engine.BrabevexModel.Lines[0].TakeOnAir(1);
            WaitFor(() => engine.BrabevexModel.Lines[0].State == LineModelState.OnAir, "on air");
            FarEnd("hangup studio.line#1");
            WaitFor(() => _cloud.CallRecords.Any(c => c.Number == "5551234"), "call record in the cloud");
            PhoneCallRecordDTO record = _cloud.CallRecords.Single(c => c.Number == "5551234");
            Assert.Equal(new object[] { "Bob", "Leeds", true }, new object[] { record.Name, record.Location, record.OnAir });

            FarEnd("ring studio.line#2 remote=\"5551234\"");
            WaitFor(() => engine.BrabevexModel.Lines[1].CallerStats.TotalCalls == 1, "caller stats");
            Assert.Equal("Leeds", engine.BrabevexModel.Lines[1].CallDetails.Location);
        }

        [Fact]
        public void DirectorySchedulesAndRegionalSettingsReachASecondDesk()
        {
            MainModel desk = Online(Start());
            var entries = new BlockingCollection<DirectoryEntryDTO>();
            var deletes = new BlockingCollection<int>();
            var schedules = new BlockingCollection<ScheduleModel>();
            MainModel other = Start();
            // These handlers are attached before the second desk comes online so that pushes from
            // the first desk land in the queues; directory deletes and schedule deletes share one
            // queue and are taken in the order they were made.
            other.CloudCommunication.NewDirectoryEntryReceived += (s, e) => e.DirectoryEntries.ForEach(entries.Add);
            other.CloudCommunication.DeleteDirectoryReceived += (s, e) => deletes.Add(e.Parameter);
            other.CloudCommunication.NewScheduleEntryReceived += (s, e) => e.ScheduleEntries.ForEach(schedules.Add);
            other.CloudCommunication.DeleteScheduleReceived += (s, e) => deletes.Add(e.Parameter);

            desk.RegionalSettingsModel.CountryCode = "44";
            desk.RegionalSettingsModel.AreaCode = "01444";
            desk.RegionalSettingsModel.LongDistanceCode = "0";
            // The settings are saved to the cloud before the second desk connects, so that desk
            // can only see them by fetching them as it comes online.
            desk.SaveRegionalSettingsToServer();
            Online(other);
            WaitFor(() => other.RegionalSettingsModel.AreaCode == "01444" && other.RegionalSettingsModel.CountryCode == "44", "regional settings fetched");

            // The ID the cloud returns for the new entry is used to build the delete, and the
            // pushed delete must carry the same ID back.
            int? entry = desk.AddDirectoryEntry(new DirectoryEntryModel("Pat", "01444555123", "Haywards Heath", "", "")).Result;
            Assert.True(entries.TryTake(out DirectoryEntryDTO received, 10000) && received.Name == "Pat");
            Assert.True(desk.DeleteDirectoryEntry(new DirectoryEntryModel(entry.Value, "Pat", "01444555123", "", "", "")).Result);
            Assert.True(deletes.TryTake(out int deleted, 10000) && deleted == entry);

            var schedule = new ScheduleModel(DateTime.Today.AddHours(18), "News", false);
            schedule.ID = desk.AddScheduleEntry(schedule).Result;
            Assert.True(schedules.TryTake(out ScheduleModel pushed, 10000));
            Assert.Equal(new object[] { "News", schedule.ID }, new object[] { pushed.ScheduleName, pushed.ID });
            Assert.True(desk.DeleteScheduleEntry(schedule).Result);
            Assert.True(deletes.TryTake(out deleted, 10000) && deleted == schedule.ID);
        }

        [Fact]
        public void SendsItsLogWhenTheCloudAsks()
        {
            MainModel engine = Start();
            VelroTo.Common.Log.General.WriteLine("Engine test line for the cloud");
            // The log request is queued for this client's MAC before the engine connects, and the
            // line written above must appear among the uploaded log lines once the engine is
            // online.
            _cloud.RequestLogs(engine.Settings.ClientMac, LoggingLevel.Info);
            Online(engine);
            WaitFor(() => _cloud.LogLines.Any(l => l.Line.Message.Contains("Engine test line for the cloud")), "log lines in the cloud");
        }

        [Fact]
        public void OffersTheReleaseAndHandsItToTheUpdater()
        {
            MainModel engine = Start();
            var checkedRelease = new ManualResetEventSlim();
            // Attached before Online so that a release check made while the engine connects is not
            // missed.
            engine.ReleaseChecked += (s, e) => checkedRelease.Set();
            Online(engine);
            Assert.True(checkedRelease.Wait(10000));
            Assert.True(engine.Release.UpgradeAvailable);
            Assert.Equal(new Version(2, 2, 0, 0), engine.Release.LatestRelease.Version);
            Assert.True(engine.InstallRelease(engine.Release.LatestRelease).Result);
            WaitFor(() => _updater.Versions.Contains("2.2.0.0"), "updater told");
        }

        [Fact]
        public void RecordingCleanUpRemovesUnfinishedRecordingsOnly()
        {
            MainModel engine = Start();
            string folder = engine.Settings.RecordingFolder;
            Directory.CreateDirectory(folder);
            // The two files follow the same recording name pattern but differ in time and
            // extension; the .pcm file counts as unfinished and must be removed, while the .wav
            // file must be kept.
            string unfinished = Path.Combine(folder, "desk Studio Show 20261215 101500 Device 1.pcm");
            string finished = Path.Combine(folder, "desk Studio Show 20261215 101000 Device 1.wav");
            File.WriteAllBytes(unfinished, new byte[16]);
            File.WriteAllBytes(finished, new byte[16]);
            engine.RecordingCleanUp();
            Assert.False(File.Exists(unfinished));
            Assert.True(File.Exists(finished));
            File.Delete(finished);
        }

        public override void Dispose()
        {
            _engines.ForEach(e => e.Dispose());
            _cloud.Dispose();
            _updater.Dispose();
            File.Delete(_installer);
            base.Dispose();
        }
    }
}
