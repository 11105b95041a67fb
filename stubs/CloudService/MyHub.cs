// Stand-in for the program's cloud service, which cannot be had here (see CloudService.cs); not the
// real service's code. This is the SignalR 2 hub "MyHub" that 005_Core's Cloud/SignalR.cs calls. Each
// connection joins its account's group (the account comes from the sign-in cookie) and the group of
// the studio and show it names, and is greeted with WelcomeToTheCloud(true). Adds, updates and
// deletes are kept by the service and pushed to the account's other connections; a private directory
// entry (one naming a studio) is listed to and pushed to the connections on its studio and show only.
// Caller lookups are worked out from the call records held.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR;
using XScreenCloud.DTO;

namespace CloudService
{
    public class MyHub : Hub
    {
        private readonly CloudService _service;

        public MyHub(CloudService service)
        {
            _service = service;
        }

        private string Account => _service.UserOf(Context.RequestCookies[CloudService.CookieName]?.Value);

        private dynamic Others => Clients.OthersInGroup(Account);

        private string ShowGroup(string studio, string show) => Account + "/" + studio + "/" + show;

        private bool Visible(DirectoryEntryDTO entry) => string.IsNullOrEmpty(entry.StudioName)
            || entry.StudioName == Context.QueryString["studio"] && entry.ShowName == Context.QueryString["show"];

        public override async Task OnConnected()
        {
            await Groups.Add(Context.ConnectionId, Account);
            await Groups.Add(Context.ConnectionId, ShowGroup(Context.QueryString["studio"], Context.QueryString["show"]));
            Console.WriteLine("Hub connection {0} for {1}, client {2}, studio {3}, show {4}", Context.ConnectionId, Account,
                Context.QueryString["clientMacAddress"], Context.QueryString["studio"], Context.QueryString["show"]);
            await Clients.Caller.WelcomeToTheCloud(true);
            await base.OnConnected();
        }

        public int? AddCallRecord(PhoneCallRecordDTO call)
        {
            lock (_service.Sync)
            {
                call.PhoneCallRecordID = _service.NewId();
                call.Recordings = call.Recordings ?? new List<RecordingDTO>();
                _service.Calls.Add(call);
            }
            Others.ReceiveNewCallLog(call);
            return call.PhoneCallRecordID;
        }

        public bool UpdateCallRecord(PhoneCallRecordDTO call)
        {
            lock (_service.Sync)
            {
                int index = _service.Calls.FindIndex(c => c.PhoneCallRecordID == call.PhoneCallRecordID);
                if (index < 0)
                    return false;
                // Recordings come by AddCallRecording, so the held ones stay.
                call.Recordings = _service.Calls[index].Recordings;
                _service.Calls[index] = call;
            }
            Others.ReceiveUpdatedCallLog(call);
            return true;
        }

        public List<PhoneCallRecordDTO> ListCallLogs(int maxToRetrieve)
        {
            lock (_service.Sync)
                return _service.Calls.OrderByDescending(c => c.StartTimeUTC).Take(maxToRetrieve).ToList();
        }

        public int? AddCallRecording(RecordingDTO recording)
        {
            PhoneCallRecordDTO call;
            lock (_service.Sync)
            {
                recording.RecordingID = _service.NewId();
                _service.Recordings.Add(recording);
                call = _service.Calls.Find(c => c.PhoneCallRecordID == recording.PhoneCallRecordID);
                call?.Recordings.Add(recording);
            }
            if (call != null)
                Others.ReceiveUpdatedCallLog(call);
            return recording.RecordingID;
        }

        public string GetCallerLocation(string number)
        {
            lock (_service.Sync)
                return LocationOf(number);
        }

        public CallerDetailsDTO GetCallerInfo(string callingNumber, bool lookUpLocation, string internationalNumber)
        {
            lock (_service.Sync)
            {
                List<PhoneCallRecordDTO> calls = CallsOf(callingNumber, internationalNumber);
                PhoneCallRecordDTO last = calls.FirstOrDefault();
                string name = !string.IsNullOrEmpty(last?.Name) ? last.Name
                    : _service.Directory.Where(d => Matches(d.Number, callingNumber, internationalNumber)).Select(d => d.Name).FirstOrDefault() ?? "";
                return new CallerDetailsDTO(name, lookUpLocation ? LocationOf(callingNumber, internationalNumber) : "",
                    last ?? new PhoneCallRecordDTO(), calls.Count, calls.Count(c => c.StartTimeUTC >= DateTime.UtcNow.AddDays(-7)));
            }
        }

        public List<PhoneCallRecordDTO> LookupCallerHistory(string number)
        {
            lock (_service.Sync)
                return CallsOf(number);
        }

        public int? AddDirectoryEntry(DirectoryEntryDTO entry)
        {
            lock (_service.Sync)
            {
                entry.DirectoryEntryID = _service.NewId();
                _service.Directory.Add(entry);
            }
            (string.IsNullOrEmpty(entry.StudioName) ? Others : Clients.OthersInGroup(ShowGroup(entry.StudioName, entry.ShowName)))
                .ReceiveNewDirectoryEntry(entry);
            return entry.DirectoryEntryID;
        }

        public List<DirectoryEntryDTO> ListDirectoryEntries()
        {
            lock (_service.Sync)
                return _service.Directory.Where(Visible).ToList();
        }

        public bool DeleteDirectoryEntry(int id)
        {
            lock (_service.Sync)
            {
                if (_service.Directory.RemoveAll(d => d.DirectoryEntryID == id) == 0)
                    return false;
            }
            Others.ReceiveDeleteDirectory(id);
            return true;
        }

        public int? AddScheduleEntry(ScheduleDTO entry)
        {
            lock (_service.Sync)
            {
                entry.ID = _service.NewId();
                _service.Schedules.Add(entry);
            }
            Others.ReceiveNewScheduleEntry(entry);
            return entry.ID;
        }

        public List<ScheduleDTO> ListScheduleEntries()
        {
            lock (_service.Sync)
                return _service.Schedules.ToList();
        }

        public bool DeleteScheduleEntry(int id)
        {
            lock (_service.Sync)
            {
                if (_service.Schedules.RemoveAll(s => s.ID == id) == 0)
                    return false;
            }
            Others.ReceiveDeleteSchedule(id);
            return true;
        }

        public ClientLogRequestDetailsDTO ListLoggingRequests()
        {
            return _service.TakeLogRequest(Context.QueryString["clientMacAddress"]);
        }

        /// <summary>The data last set for the Windows region, or an empty one (HasValues false).</summary>
        public RegionalInfoDTO GetRegionalData(string windowsRegionalCode)
        {
            lock (_service.Sync)
                return _service.Regions.TryGetValue(windowsRegionalCode ?? "", out RegionalInfoDTO info) ? info : new RegionalInfoDTO();
        }

        public bool SetRegionalData(RegionalInfoDTO info)
        {
            lock (_service.Sync)
                _service.Regions[info.WindowsRegionCode ?? ""] = info;
            return true;
        }

        private static bool Matches(string number, params string[] wanted) =>
            !string.IsNullOrEmpty(number) && wanted.Contains(number);

        /// <summary>The calls from any of the numbers, newest first.</summary>
        private List<PhoneCallRecordDTO> CallsOf(params string[] numbers) =>
            _service.Calls.Where(c => Matches(c.Number, numbers)).OrderByDescending(c => c.StartTimeUTC).ToList();

        /// <summary>The newest location known for the numbers, from the calls and then the directory, or "".</summary>
        private string LocationOf(params string[] numbers) =>
            CallsOf(numbers).Select(c => c.Location)
                .Concat(_service.Directory.Where(d => Matches(d.Number, numbers)).Select(d => d.Location))
                .FirstOrDefault(l => !string.IsNullOrEmpty(l)) ?? "";
    }
}
