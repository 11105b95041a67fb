/*
 * Integration tests that drive Core's SignalR cloud client against an in-process CloudService,
 * which each test builds afresh with an account, an offered release version and an installer file.
 * Connect signs a client in through Register and expects the licence to be refused. It then runs
 * the caller's subscriptions and hands over to Ready, which connects with the service's first
 * token and blocks until ConnectedAndReadyReceived. Events pushed to one client by another
 * client's calls are gathered into BlockingCollections, and Next pulls the first matching item
 * within ten seconds. Dispose disconnects every client that Ready connected, stops the service and
 * deletes the installer file.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Core.Brabevex;
using Core.Cloud;
using Core.Model;
using Core.Tools;
using Newtonsoft.Json;
using VelroTo.Common;
using XScreenCloud.DTO;
using Xunit;
using Version = System.Version;

namespace Core.Tests
{
    /// <summary>Core's cloud client against the cloud stand-in, which each test starts where
    /// "[account] server=LOCAL" points the client (http://localhost:50065/) and stops after. The
    /// stand-in signs the account in and never grants a licence, so the tests connect with the cookie
    /// and token its sign-in gave, as an unlicensed program.</summary>
    public class CloudTests : IDisposable
    {
        /// <summary>
        /// Two desk MACs on one account let a test act through one client and watch what the other
        /// is pushed; UnitMac is the unit's address sent with every sign-in and connect.
        /// </summary>
        private const string User = "desk@example.org", Password = "on-air", MacA = "00-15-5D-00-00-0A",
            MacB = "00-15-5D-00-00-0B", UnitMac = "00-50-C2-A0-B1-C2", Studio = "Studio A", Show = "Morning Show";
        private static readonly Version ClientVersion = new Version(2, 0, 0, 0), Firmware = new Version(2, 4, 1);
        // The folder and name the program logs with (010's Program.Main).
        private static readonly string ProgramLogFolder =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VelroTo\\XScreen2");
        /// <summary>
        /// Filled by Ready before it waits, so Dispose disconnects a client even when its test
        /// fails part way; clients that never went through Ready are not held here.
        /// </summary>
        private readonly List<SignalR> _clients = new List<SignalR>();
        /// <summary>
        /// GetTempFileName makes the file empty; the constructor writes its bytes and Dispose
        /// deletes it.
        /// </summary>
        private readonly string _installer = Path.GetTempFileName();
        /// <summary>
        /// Not readonly because a test swaps it for a service with a different account.
        /// </summary>
        private CloudService.CloudService _service;

        public CloudTests()
        {
            // Log.Instance is shared across the process while xUnit makes a new CloudTests for
            // each test, so the log is set up once and later tests reuse it; Logging.GetLogs then
            // reads the same files the program would.
            if (Log.Instance?.LogFileFolder != ProgramLogFolder)
            {
                // CreateDirectory does nothing when the folder already exists.
                Directory.CreateDirectory(ProgramLogFolder);
                Log.CreateInstance(ProgramLogFolder, "XScreen2 ", 7);
            }
            // These bytes are compared byte for byte with the downloaded installer, so any content
            // works as long as both sides read the same file.
            File.WriteAllBytes(_installer, new byte[] { 0x4D, 0x5A, 0x90, 0, 3 });
            _service = new CloudService.CloudService(User, Password, "2.1.0.0", _installer);
        }

        /// <summary>
        /// Clients disconnect while the service is still running; only then is the service stopped
        /// and the installer removed.
        /// </summary>
        public void Dispose()
        {
            _clients.ForEach(c => c.Disconnect());
            _service.Dispose();
            File.Delete(_installer);
        }

        /// <summary>
        /// Every field except the user, password and MAC is fixed, so tests differ only in who
        /// signs in and from which desk.
        /// </summary>
        private static LoginResponse Register(SignalR cloud, string user, string password, string mac = MacA) =>
            cloud.RegisterUser(user, password, mac, new List<string>(), ClientVersion, UnitMac, Firmware, BrabevexSystemType.Vx,
                "Desk unit", Studio, Show, "127.0.0.2");

        /// <summary>Connects a signed-in client with the stand-in's token and returns once it is ready.</summary>
        private SignalR Ready(SignalR cloud, string mac, string studio = Studio)
        {
            // The handler is attached before ConnectAsync so a ready signal that arrives early is
            // not missed; the event stays set once raised.
            var ready = new ManualResetEventSlim();
            cloud.ConnectedAndReadyReceived += (s, e) => ready.Set();
            // Added before connecting, so Dispose disconnects this client even if the wait below
            // times out.
            _clients.Add(cloud);
            // The token is the one the service issued at sign-in, and LicenseType.None matches the
            // refused licence.
            cloud.ConnectAsync(mac, ClientVersion, UnitMac, Firmware, "Desk unit", "127.0.0.2", studio, Show,
                _service.Tokens.First(), LicenseType.None);
            Assert.True(ready.Wait(TimeSpan.FromSeconds(15)), "the client was not ready");
            return cloud;
        }

        /// <summary>Signs in (the licence refused, the cookie kept), lets the caller subscribe, connects.</summary>
        private SignalR Connect(string mac, string studio = Studio, Action<SignalR> subscribe = null)
        {
            var cloud = new SignalR(ServerType.LOCAL);
            // Stops the test at once if the sign-in did not succeed with the licence refused.
            Assert.Equal(LoginState.InvalidResponse, Register(cloud, User, Password, mac).LoginState);
            // Subscriptions run after sign-in but before ConnectAsync, so the caller's handlers
            // catch the first lists pushed on connect.
            subscribe?.Invoke(cloud);
            return Ready(cloud, mac, studio);
        }

        /// <summary>
        /// Takes items in arrival order and discards those that fail the match, so a discarded item
        /// is gone for any later Next on the same collection.
        /// </summary>
        private static T Next<T>(BlockingCollection<T> items, Func<T, bool> match)
        {
            DateTime deadline = DateTime.Now.AddSeconds(10);
            // Each wait is the time left before the deadline, clamped at zero; for example, after
            // 9.5 seconds the wait is 0.5 seconds, and once time is up TryTake with zero returns
            // false unless an item is already queued, which ends the loop.
            while (items.TryTake(out T item, deadline - DateTime.Now > TimeSpan.Zero ? deadline - DateTime.Now : TimeSpan.Zero))
            {
                if (match(item))
                    return item;
            }
            throw new TimeoutException("nothing matching arrived");
        }

        /// <summary>A finished call as BrabevexModel reports it when its line goes idle.</summary>
        private static PhoneCallRecordDTO Call(string number, string name, int seconds) =>
            new PhoneCallRecordDTO(seconds, 0, "TODO", 2, true, true, name, number, "Haywards Heath", "", 1, 0, 0, "");

        [Fact]
        public void SignsInWithoutALicenceAndAgainWithTheToken()
        {
            // A fresh client is used for each sign-in, so no state carries over between the three
            // attempts.
            LoginResponse first = Register(new SignalR(ServerType.LOCAL), User, Password);
            // Signed in, the licence answer refused: no licence, and the token is handed on with a licence only.
            Assert.Equal((LoginState.InvalidResponse, LicenseType.None, ""), (first.LoginState, first.LicenseInfo.Type, first.SecureToken));
            Assert.NotEmpty(first.ServerFeedback);
            // A wrong password gives BadLogin rather than InvalidResponse.
            Assert.Equal(LoginState.BadLogin, Register(new SignalR(ServerType.LOCAL), User, "off-air").LoginState);

            var again = new SignalR(ServerType.LOCAL);
            // A token the service never issued is refused the same way as a wrong password.
            Assert.Equal(LoginState.BadLogin, again.AuthenticateToken(MacA, new List<string>(), UnitMac, "not-a-token").LoginState);
            // Single also shows that the first successful sign-in produced exactly one token,
            // because the failed one added none.
            Assert.Equal(LoginState.InvalidResponse, again.AuthenticateToken(MacA, new List<string>(), UnitMac, _service.Tokens.Single()).LoginState);
            Assert.True(Ready(again, MacA).Connected);
        }

        [Fact]
        public void SignsInAnAccountWhoseNameAndPasswordHoldFormCharacters()
        {
            // The constructor's service is disposed before its replacement is made; Dispose at the
            // end then disposes the replacement.
            _service.Dispose();
            _service = new CloudService.CloudService("news+desk@example.org", "on&air=100%");
            // In form encoding '+' reads as a space and '&', '=' and '%' delimit or escape, so
            // this sign-in succeeds only if the client escapes them.
            Assert.Equal(LoginState.InvalidResponse, Register(new SignalR(ServerType.LOCAL), "news+desk@example.org", "on&air=100%").LoginState);
        }

        [Fact]
        public void ConnectsAndIsReadyOnceTheFirstListsArrive()
        {
            var seen = new ConcurrentQueue<string>();
            // Ready's own ready handler is attached after these, so "ready" is queued before Ready
            // returns.
            SignalR cloud = Connect(MacA, subscribe: c =>
            {
                c.NewCallLogReceived += (s, e) => seen.Enqueue("calls");
                c.NewDirectoryEntryReceived += (s, e) => seen.Enqueue("directory");
                c.LogRequestedReceived += (s, e) => seen.Enqueue("log requests");
                c.ConnectedAndReadyReceived += (s, e) => seen.Enqueue("ready");
            });
            Assert.True(cloud.Connected);
            // The order is part of the contract: both lists and the log requests arrive before the
            // client reports ready.
            Assert.Equal(new[] { "calls", "directory", "log requests", "ready" }, seen);
            // Disconnecting here is repeated by Dispose, since the client is still in _clients.
            cloud.Disconnect();
            Assert.False(cloud.Connected);
        }

        [Fact]
        public async Task DirectoryEntriesAreAddedListedDeletedAndPushed()
        {
            var pushed = new BlockingCollection<DirectoryEntryDTO>();
            var deleted = new BlockingCollection<int>();
            var listed = new BlockingCollection<DirectoryEntryDTO>();
            SignalR a = Connect(MacA);
            Connect(MacB, subscribe: b =>
            {
                // Entries pushed when A adds one reach B through the same event that carries
                // listed entries.
                b.NewDirectoryEntryReceived += (s, e) => e.DirectoryEntries.ForEach(pushed.Add);
                b.DeleteDirectoryReceived += (s, e) => deleted.Add(e.Parameter);
            });
            var entry = new DirectoryEntryModel("Pat Caller", "01444555123", "Haywards Heath", "", "");
            entry.DirectoryEntryID = await a.AddDirectoryEntry(entry.DTO());
            Assert.Equal("Pat Caller", Next(pushed, d => d.DirectoryEntryID == entry.DirectoryEntryID).Name);

            // A's handler is attached only after the add, so what it collects comes from
            // ListDirectoryEntries rather than from its own push.
            a.NewDirectoryEntryReceived += (s, e) => e.DirectoryEntries.ForEach(listed.Add);
            Assert.True(await a.ListDirectoryEntries());
            Assert.Equal("01444555123", Next(listed, d => d.DirectoryEntryID == entry.DirectoryEntryID).Number);
            Assert.True(await a.DeleteDirectoryEntry(entry.DTO()));
            // B is told only the ID of the entry A deleted.
            Assert.Equal(entry.DirectoryEntryID, Next(deleted, id => true));
        }

        [Fact]
        public async Task PrivateDirectoryEntriesAreListedOnTheirStudioAndShowOnly()
        {
            // A studio name holding '&' and spaces checks that it is matched whole.
            const string studio = "Studio 1 & 2";
            var listedHere = new BlockingCollection<DirectoryEntryDTO>();
            var listedThere = new BlockingCollection<DirectoryEntryDTO>();
            SignalR here = Connect(MacA, studio);
            SignalR there = Connect(MacB, "Studio 3");
            int? id = await here.AddDirectoryEntry(new DirectoryEntryModel("Pat Caller", "01444555123", "", studio, Show).DTO());
            // SingleOrDefault gives null for an empty list, which is what the other studio should
            // get.
            here.NewDirectoryEntryReceived += (s, e) => listedHere.Add(e.DirectoryEntries.SingleOrDefault());
            there.NewDirectoryEntryReceived += (s, e) => listedThere.Add(e.DirectoryEntries.SingleOrDefault());
            Assert.True(await here.ListDirectoryEntries() && await there.ListDirectoryEntries());
            Assert.Equal(id, Next(listedHere, d => true)?.DirectoryEntryID);
            // A null item still passes the match, so Next returns it instead of timing out.
            Assert.Null(Next(listedThere, d => true));
        }

        [Fact]
        public async Task CallRecordsAreSentUpdatedGivenRecordingsAndListed()
        {
            var pushed = new BlockingCollection<PhoneCallRecordDTO>();
            var updated = new BlockingCollection<PhoneCallRecordDTO>();
            var listed = new BlockingCollection<PhoneCallRecordDTO>();
            SignalR a = Connect(MacA);
            Connect(MacB, subscribe: b =>
            {
                b.NewCallLogReceived += (s, e) => e.CallLogs.ForEach(pushed.Add);
                b.UpdatedCallLogReceived += (s, e) => e.CallLogs.ForEach(updated.Add);
            });
            PhoneCallRecordDTO call = Call("01444555123", "Pat Caller", 95);
            // The cloud assigns the record's ID; it is kept on the DTO so the update and the
            // lookup below refer to the same call.
            call.PhoneCallRecordID = await a.SendCallLog(call);
            Assert.Equal("01444555123", Next(pushed, c => c.PhoneCallRecordID == call.PhoneCallRecordID).Number);

            call.Comment = "wants a prize";
            Assert.True(await a.UpdateCallLog(call));
            Assert.Equal("wants a prize", Next(updated, c => c.PhoneCallRecordID == call.PhoneCallRecordID).Comment);
            var recording = new RecordingDTO(call.PhoneCallRecordID, MacA, "Desk", "/srv/recordings/pat.wav", 95, call.StartTimeUTC);
            Assert.NotNull(await a.SendRecordingDetails(recording));
            // The update carrying the recording is matched by its recording count, because the
            // comment update before it was already taken from the queue.
            Assert.Equal(recording.FileLocation, Next(updated, c => c.Recordings.Count == 1).Recordings[0].FileLocation);

            a.NewCallLogReceived += (s, e) => e.CallLogs.ForEach(listed.Add);
            Assert.True(await a.ListCallLogs());
            PhoneCallRecordDTO held = Next(listed, c => c.PhoneCallRecordID == call.PhoneCallRecordID);
            // The listed copy holds both the comment and the recording.
            Assert.Equal(("wants a prize", 1), (held.Comment, held.Recordings.Count));
        }

        [Fact]
        public async Task LooksUpCallersFromTheStoredCalls()
        {
            SignalR a = Connect(MacA);
            PhoneCallRecordDTO old = Call("01444555123", "Pat Caller", 60);
            // Ten days back, this call counts in TotalCalls but not in Last7Days, giving the
            // expected 2 and 1.
            old.StartTimeUTC = DateTime.UtcNow.AddDays(-10);
            int? first = await a.SendCallLog(old);
            int? last = await a.SendCallLog(Call("01444555123", "Pat Caller", 30));

            CallerDetailsDTO known = await a.LookupCallerInfo("01444555123", true, "441444555123");
            Assert.Equal((last, "Pat Caller", "Haywards Heath", 2, 1),
                (known.LastPhoneCall.PhoneCallRecordID, known.Name, known.Location, known.TotalCalls, known.Last7Days));
            // History comes newest first: the call sent last, then the older one.
            Assert.Equal(new[] { last, first }, (await a.LookupCallerHistory("01444555123")).Select(c => c.PhoneCallRecordID));

            CallerDetailsDTO unknown = await a.LookupCallerInfo("01632960000", true, "441632960000");
            // An unknown number still gets a LastPhoneCall object, with a null ID, no calls and an
            // empty location.
            Assert.Equal((null, 0, ""), (unknown.LastPhoneCall.PhoneCallRecordID, unknown.TotalCalls, unknown.Location));
            Assert.Empty(await a.LookupCallerHistory("01632960000"));
        }

        [Fact]
        public async Task ScheduleEntriesAreAddedListedDeletedAndPushed()
        {
            var pushed = new BlockingCollection<ScheduleModel>();
            var deleted = new BlockingCollection<int>();
            var listed = new BlockingCollection<ScheduleModel>();
            SignalR a = Connect(MacA);
            Connect(MacB, subscribe: b =>
            {
                b.NewScheduleEntryReceived += (s, e) => e.ScheduleEntries.ForEach(pushed.Add);
                b.DeleteScheduleReceived += (s, e) => deleted.Add(e.Parameter);
            });
            var slot = new ScheduleDTO(UnitMac, Studio, Show, DateTime.UtcNow.AddHours(1), "News at ten", false);
            int? id = await a.AddScheduleEntry(slot);
            Assert.Equal("News at ten", Next(pushed, s => s.ID == id).ScheduleName);

            a.NewScheduleEntryReceived += (s, e) => e.ScheduleEntries.ForEach(listed.Add);
            Assert.True(await a.ListScheduleEntries());
            ScheduleModel held = Next(listed, s => s.ID == id);
            // The entry is deleted through the model as it was listed, not through the DTO that
            // was sent.
            Assert.True(await a.DeleteScheduleEntry(held));
            Assert.Equal(id, Next(deleted, d => true));
        }

        [Fact]
        public async Task RegionalSettingsAreStoredForTheRegion()
        {
            var region = new RegionalInfoDTO { WindowsRegionCode = "en-GB", InternationalCode = "00", CountryCode = "44",
                LongDistanceCode = "0", AreaCode = "01444", MinimumLookupLength = 6 };
            Assert.True(await Connect(MacA).SetRegionalData(region));
            // The region is read by a different client than the one that set it, so it is stored
            // per region, not per client.
            RegionalInfoDTO back = await Connect(MacB).GetRegionalData("en-GB");
            // Comparing the serialized forms checks every property in one assertion.
            Assert.Equal(JsonConvert.SerializeObject(region), JsonConvert.SerializeObject(back));
        }

        [Fact]
        public async Task UploadsTheProgramLogWhenTheCloudAsksForIt()
        {
            // One second earlier so that a line logged in the same second as the connect still
            // counts.
            DateTime start = DateTime.UtcNow.AddSeconds(-1);
            // The request is placed before the client connects, so it arrives among the lists
            // pushed on connect.
            _service.RequestLogs(MacA, LoggingLevel.Verbose, Logger.CloudComms);
            var requests = new BlockingCollection<ClientLogRequestDetailsDTO>();
            SignalR a = Connect(MacA, subscribe: c => c.LogRequestedReceived += (s, e) => requests.Add(e.LogsRequested));
            // Pushes without a request carry null and are skipped.
            ClientLogRequestDetailsDTO request = Next(requests, r => r != null);

            // The requested level is saved to the program's configuration (here the test assembly's).
            string config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath, saved = File.ReadAllText(config);
            // The configuration file is restored in finally, so the saved level does not carry
            // into other runs.
            try
            {
                Logging.SetLoggingVerbosity(request.LogsRequested);
                Assert.Contains("<add name=\"cloudcomms\" value=\"4\" />", File.ReadAllText(config));
            }
            finally
            {
                File.WriteAllText(config, saved);
            }

            // The client's own lines of this connection reach the program's log file shortly.
            Func<LoggingLineDTO, bool> welcome = l => l.Logger == Logger.CloudComms && l.Message.Contains("Welcome to cloud") && l.DateTimeUTC >= start;
            // Under Mono the writer's append fails while the log is open for reading, so the line
            // is given time to reach the file before the log is read.
            Thread.Sleep(1000);
            List<LoggingLineDTO> lines = Logging.GetLogs(request);
            // Polls every 100 ms for up to ten seconds until this connection's welcome line is in
            // what GetLogs returns.
            for (DateTime deadline = DateTime.Now.AddSeconds(10); !lines.Any(welcome) && DateTime.Now < deadline; lines = Logging.GetLogs(request))
                Thread.Sleep(100);
            Assert.True(a.SendLogs(MacA, lines));
            Assert.Contains(_service.LogLines, l => l.ClientMac == MacA && welcome(l.Line));

            // Asked again, the client sends only what the cloud has not had.
            DateTime newest = _service.LogLines.Max(l => l.Line.DateTimeUTC);
            // This second request names no logger, and the client fetches it itself through
            // GetLoggingRequests.
            _service.RequestLogs(MacA, LoggingLevel.Info);
            Assert.True(await a.GetLoggingRequests());
            // Every line returned for the new request is dated at or after the newest line the
            // cloud already holds.
            Assert.All(Logging.GetLogs(Next(requests, r => r != null)), l => Assert.True(l.DateTimeUTC >= newest));
        }

        [Fact]
        public void CollectsAMultiLineEntryWholeWhenItIsTheLastInTheLog()
        {
            // A fresh GUID picks this entry out among lines that earlier tests wrote to the shared
            // log.
            string mark = Guid.NewGuid().ToString("N");
            // The message spans two lines, so GetLogs must join the second line onto the entry it
            // continues.
            Log.General.WriteError("Failed " + mark + "\r\nat Core.Cloud.SignalR.ListCallLogs()");
            // As above, the entry is given time to reach the file before the log is read.
            Thread.Sleep(1000);
            LoggingLineDTO entry = null;
            // The log writer may not have written the whole entry yet when its first line is there.
            for (DateTime deadline = DateTime.Now.AddSeconds(10); entry?.Message.Contains("ListCallLogs()") != true && DateTime.Now < deadline; Thread.Sleep(100))
                entry = Logging.GetLogs(new ClientLogRequestDetailsDTO()).FirstOrDefault(l => l.Message.Contains(mark));
            // A null entry, when nothing matched in time, fails here as well.
            Assert.Contains("at Core.Cloud.SignalR.ListCallLogs()", entry?.Message);
        }

        [Fact]
        public async Task FindsDownloadsAndHandsOnANewRelease()
        {
            var cloud = new SignalR(ServerType.LOCAL);
            // Version checks need no sign-in, so a new client is used.
            ReleaseInfoModel info = cloud.CheckClientVersion(MacA, ClientVersion, UnitMac);
            Assert.Equal((true, new Version(2, 1, 0, 0)), (info.UpgradeAvailable, info.LatestRelease.Version));
            string saved = await cloud.DownloadInstaller(info.LatestRelease, MacA);
            try
            {
                Assert.Equal(File.ReadAllBytes(_installer), File.ReadAllBytes(saved));
                // The service records each download by client MAC and release.
                Assert.Contains((MacA, CloudService.CloudService.ReleaseId), _service.Downloads);
            }
            finally
            {
                // The downloaded copy is deleted even when the comparison fails.
                File.Delete(saved);
            }

            var versions = new BlockingCollection<string>();
            using (var updater = new Updater.Updater())
            {
                updater.UpdateRequested += versions.Add;
                // UpdaterComms passes the version to the Updater, which raises UpdateRequested
                // with it as a string.
                Assert.True(new UpdaterComms().RequestUpdate(info.LatestRelease.Version));
                Assert.Equal("2.1.0.0", Next(versions, v => true));
            }
        }
    }
}
