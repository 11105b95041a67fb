/*
 * Talks to a cloud server in two ways: plain HTTP requests for account registration, token login,
 * log upload, version checks and installer download, and a SignalR hub connection for call logs,
 * directory entries, schedules, caller lookups and regional data. A successful RegisterUser or
 * AuthenticateToken puts the server's auth cookie into one shared cookie container, which SendLogs
 * and the hub connection then send, so a login has to come first. ConnectAsync builds the hub
 * connection from client and device details, wires server-pushed messages to the public events and
 * starts it. When the server sends WelcomeToTheCloud(true), the class pulls the current lists and
 * then raises ConnectedAndReadyReceived. Connection state changes feed the Connected property, and
 * remote call failures are logged and turned into null, false or empty return values instead of
 * being thrown.
 */
using VelroTo.Common;
using Core.Model;
using Core.Brabevex;
using Microsoft.AspNet.SignalR.Client;
using Microsoft.AspNet.SignalR.Client.Hubs;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using XScreenCloud.DTO;
using Version = System.Version;

namespace Core.Cloud
{
    /// <summary>
    /// Implements INotifyPropertyChanged so bindings can follow Connected, the only property here
    /// that raises PropertyChanged.
    /// </summary>
    public class SignalR : INotifyPropertyChanged
    {
        /// <summary>
        /// Backing field for Connected; it changes only through the Connected setter.
        /// </summary>
        private bool _connected = false;

        public string UserName { get; set; }
        /// <summary>
        /// Both stay null until ConnectAsync runs, so a hub method called earlier throws a
        /// NullReferenceException that its own catch block logs, and it returns its failure value.
        /// </summary>
        public IHubProxy HubProxy { get; set; }
        public HubConnection MyConnection { get; set; }

        public bool Connected
        {
            get { return _connected; }

            // Raises PropertyChanged on every assignment, even when the value is unchanged, so
            // each connection state transition notifies subscribers, e.g. Connecting to
            // Reconnecting sets false twice.
            set
            {
                _connected = value;
                RaisePropertyChanged("Connected");
            }
        }

        /// <summary>
        /// Created once in the constructor and shared: ExtractAuth adds the login cookie, and
        /// SendLogs and the hub connection send its contents with their requests.
        /// </summary>
        private CookieContainer _cookieJar { get; set; }

        /// <summary>
        /// Set by ConnectAsync and read by GetLatestLists to decide whether schedules are fetched;
        /// holds the enum's default value until then.
        /// </summary>
        private LicenseType License { get; set; }

        /// <summary>
        /// Keeps a trailing slash because endpoint paths such as "Account/Register" are appended by
        /// plain concatenation.
        /// </summary>
        private string ServerURI = "";

        //These events are all triggered from the server
        public event EventHandler<CallLogDTOArgs> NewCallLogReceived;

        public event EventHandler<CallLogDTOArgs> UpdatedCallLogReceived;

        /// <summary>
        /// NewCallLogReceived, NewDirectoryEntryReceived and NewScheduleEntryReceived are also
        /// raised by the List methods with a whole list in the args, so handlers receive both
        /// single pushed items and bulk results.
        /// </summary>
        public event EventHandler<DirectoryEntryDTOArgs> NewDirectoryEntryReceived;

        public event EventHandler<DirectoryEntryDTOArgs> UpdatedDirectoryEntryReceived;

        public event EventHandler<EventArgs<int>> DeleteDirectoryReceived;

        public event EventHandler<ScheduleEntryDTOArgs> NewScheduleEntryReceived;

        public event EventHandler<EventArgs<int>> DeleteScheduleReceived;

        /// <summary>
        /// Raised only after the server's welcome message and the follow-up list requests in
        /// GetLatestLists have all completed.
        /// </summary>
        public event EventHandler<EventArgs> ConnectedAndReadyReceived;

        /// <summary>
        /// Raised only from GetLoggingRequests, not from a message pushed by the hub.
        /// </summary>
        public event EventHandler<ClientLogRequestDetailsDTOArgs> LogRequestedReceived;

        public SwitchLog Log = new SwitchLog("CloudComms");

        public SignalR(ServerType type)
        {
            _cookieJar = new CookieContainer();
            // Any ServerType value without its own case falls into default and uses the same base
            // address as LIVE.
            switch (type)
            {
                case ServerType.LIVE:
                    ServerURI = "https://cloud-server.example/";
                    break;

                case ServerType.BETA:
                    ServerURI = "http://beta-server.example/";
                    break;

                case ServerType.LOCAL:
                    ServerURI = "http://localhost:50065/";
                    break;

                default:
                    ServerURI = "https://cloud-server.example/";
                    break;
            }
            Log.WriteLine($"Connecting to {type} server");
        }

        /// <summary>
        /// Posts form data to Account/Register and turns the response headers and cookie into a
        /// LoginResponse; the SecurityToken header is copied into the result only when the login
        /// succeeded.
        /// </summary>
        public LoginResponse RegisterUser(
            string user,
            string password,
            string clientMac,
            List<string> otherClientMacs,
            Version clientVersion,
            string brabevexMac,
            Version brabevexFirmware,
            BrabevexSystemType systemType,
            string brabevexName,
            string studioName,
            string showName,
            string ipAddress)
        {
            HttpWebRequest request = WebRequest.Create(ServerURI + "Account/Register") as HttpWebRequest;
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            // A container must be set on the request for the response's Cookies collection to be
            // filled; the auth cookie read from it is moved into the shared jar later by
            // ExtractAuth.
            request.CookieContainer = new CookieContainer();

            // User name and password are URL-encoded so characters such as & or = inside them stay
            // within their own form field.
            string authDetails = $"UserName={WebUtility.UrlEncode(user)}&Password={WebUtility.UrlEncode(password)}";
            string clientDetails = $"ClientMac={clientMac}&ClientName={Environment.MachineName}&ClientVersion={clientVersion.ToString()}&OS={Environment.OSVersion.ToString()}";
            string brabevexDetails = $"BrabevexMac={brabevexMac}&BrabevexFirmware={brabevexFirmware}&BrabevexName={brabevexName}&BrabevexIP={ipAddress}&SystemType={systemType}";
            // MACs are joined with "~", e.g. ["A1","B2"] gives "A1~B2" and an empty list gives "";
            // a null list throws here, before the try block, so the exception reaches the caller.
            string otherClientMacsString = string.Join("~", otherClientMacs);
            string postString = $"{authDetails}&{clientDetails}&{brabevexDetails}&otherClientMacs={otherClientMacsString}";
            byte[] postBuffer = Encoding.UTF8.GetBytes(postString);
            // ContentLength must be the UTF-8 byte count, not the character count; a character
            // such as "é" adds two bytes.
            request.ContentLength = postBuffer.Length;
            string token = "";
            string feedback = "";
            string error = "";
            string newClientMac = "";
            string licenseSecure = "";
            Cookie cookie = null;

            // GetResponse throws for error status codes as well as network failures, so any
            // non-success reply ends as FailedToConnect and its headers never reach ExtractAuth.
            try
            {
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(postBuffer, 0, postBuffer.Length);
                }
                using (var response = request.GetResponse() as System.Net.HttpWebResponse)
                {
                    // Null when the server sets no cookie of this name, which ExtractAuth treats
                    // as a failed login.
                    cookie = response.Cookies[".AspNet.ApplicationCookie"];
                    token = response.Headers.Get("SecurityToken");
                    licenseSecure = response.Headers.Get("LicenseSecure");
                    feedback = response.Headers.Get("Feedback");
                    error = response.Headers.Get("Error");
                    newClientMac = response.Headers.Get("OtherMac");
                }
            }
            catch (Exception ex)
            {
                Log.WriteError($"Failed to register with cloud error: {ex.Message}");
                feedback = "Cannot connect to server. Please ensure you are connected to the internet.";
                return new LoginResponse { LoginState = LoginState.FailedToConnect };
            }

            // ExtractAuth runs outside the try, so an exception from license decoding propagates
            // to the caller instead of becoming FailedToConnect.
            var result = ExtractAuth(cookie, licenseSecure, newClientMac, feedback, error);
            if( result.LoginState == LoginState.Success)
            {
                result.SecureToken = token;
            }
            return result;
        }

        /// <summary>
        /// Same request and response flow as RegisterUser, sending a previously issued token
        /// instead of credentials; no token is read back, so SecureToken is left unset in the
        /// result.
        /// </summary>
        public LoginResponse AuthenticateToken(
            string clientMac,
            List<string> otherClientMacs,
            string brabevexMac,
            string token)
        {
            HttpWebRequest request = WebRequest.Create(ServerURI + "Account/LoginToken") as HttpWebRequest;
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            request.CookieContainer = new CookieContainer();
            string otherClientMacsString = string.Join("~", otherClientMacs);
            string postString = $"clientMac={clientMac}&brabevexMac={brabevexMac}&token={token}&otherClientMacs={otherClientMacsString}";
            byte[] postBuffer = Encoding.UTF8.GetBytes(postString);
            request.ContentLength = postBuffer.Length;
            // Definitely assigned before use because every path through the catch returns early.
            string licenseSecure, newClientMac, feedback, error;
            Cookie cookie;
            try
            {
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(postBuffer, 0, postBuffer.Length);
                }
                using (var response = request.GetResponse() as System.Net.HttpWebResponse)
                {
                    cookie = response.Cookies[".AspNet.ApplicationCookie"];
                    licenseSecure = response.Headers.Get("LicenseSecure");
                    newClientMac = response.Headers.Get("OtherMac");
                    feedback = response.Headers.Get("Feedback");
                    error = response.Headers.Get("Error");
                }
            }
            catch (Exception ex)
            {
                Log.WriteError($"Failed to authenticate token with cloud error: {ex.Message}");
                return new LoginResponse { LoginState = LoginState.FailedToConnect };
            }
            return ExtractAuth(cookie, licenseSecure, newClientMac, feedback, error);
        }

        /// <summary>
        /// Success needs both a cookie and a license string that decodes to a non-null LicenseDTO;
        /// every other case falls through to the error mapping below.
        /// </summary>
        private LoginResponse ExtractAuth(Cookie authCookie,
            string licenseSecure,
            string otherMac,
            string feedback,
            string error)
        {
            LoginResponse retVal = new LoginResponse();

            if (authCookie != null)
            {
                // The cookie joins the shared jar before the license is checked, so it stays there
                // even when decoding returns null and the login is reported as failed.
                _cookieJar.Add(authCookie);
                XScreenCloud.DTO.LicensingTool licensingNotCryptRetriever = new XScreenCloud.DTO.LicensingTool(false);
                Log.WriteVerbose("Secure license '{0}' received.", licenseSecure);
                LicenseDTO result = licensingNotCryptRetriever.Decrypt(licenseSecure);

                if (result != null)
                {
                    retVal.LicenseInfo = new LicenseModel(result, licenseSecure);
                    retVal.LoginState = LoginState.Success;

                    // With null otherMac, "?.Length > 0" compares null with 0, which is false, so
                    // NewClientMac stays unset for both null and empty values.
                    if (otherMac?.Length > 0)
                    {
                        retVal.NewClientMac = otherMac;
                    }
                    return retVal;
                }
            }

            // Only the exact value "BadLogin" maps to BadLogin; "InvalidParameters", any other
            // text and a missing header all give InvalidResponse. Example: a cookie is present but
            // the license decodes to null and no Error header came back, so the result is
            // InvalidResponse.
            if (error?.Length > 0)
            {
                switch (error)
                {
                    case "BadLogin":
                        retVal.LoginState = LoginState.BadLogin;
                        break;

                    case "InvalidParameters":
                    default:
                        retVal.LoginState = LoginState.InvalidResponse;
                        break;
                }
            }
            else
            {
                retVal.LoginState = LoginState.InvalidResponse;
            }

            // Reached only on failure, since the success path returned above, so ServerFeedback is
            // never set on a successful login.
            if (feedback?.Length > 0)
            {
                Log.WriteWarning($"Login problems, Feedback {feedback}");
                retVal.ServerFeedback = feedback;
            }
            return retVal;
        }

        /// <summary>
        /// Uploads log lines to the server using the shared cookie jar, so the upload is sent with
        /// the login cookie only if a login has already succeeded.
        /// </summary>
        public bool SendLogs(string clientMac, IList<LoggingLineDTO> logFiles)
        {
            bool success = false;
            HttpWebRequest request = WebRequest.Create(ServerURI + "api/log/postlogs") as HttpWebRequest;
            request.Method = "POST";
            request.ContentType = "application/x-www-form-urlencoded";
            request.CookieContainer = _cookieJar;
            // The builder starts with a line break and each serialised line ends with one, e.g.
            // lines "a" and "b" give a newline, "a", newline, "b", newline.
            StringBuilder sb = new StringBuilder(Environment.NewLine);

            foreach (var line in logFiles)
            {
                sb.AppendLine(line.Serialise());
            }

            string postString = $"clientMac={clientMac}&logFiles={sb.ToString()}";
            byte[] postBuffer = Encoding.UTF8.GetBytes(postString);
            request.ContentLength = postBuffer.Length;
            try
            {
                using (Stream stream = request.GetRequestStream())
                {
                    stream.Write(postBuffer, 0, postBuffer.Length);
                }
                // Only 202 Accepted counts as success; a 200 OK reply returns false.
                using (var response = request.GetResponse() as System.Net.HttpWebResponse)
                {
                    //Accpeted means we have sent the request to the cloud to upload the logs
                    success = (response.StatusCode == HttpStatusCode.Accepted);
                }
            }
            catch (Exception ex)
            {
                Log.WriteError($"Failed to send client logs to cloud - {ex.Message}");
            }
            return success;
        }

        /// <summary>
        /// Downloads the release into a shared installers folder and returns the file path, or ""
        /// when the status is not exactly 200 OK or the download or write fails.
        /// </summary>
        public async Task<string> DownloadInstaller(ReleaseModel release, string clientMac)
        {
            string installerPath = "";
            try
            {
                using (var client = new HttpClient())
                {
                    using (HttpResponseMessage response = await client.GetAsync(release.URL))
                    {
                        if (response.StatusCode == HttpStatusCode.OK)
                        {
                            // GetAsync with its default completion option has already buffered the
                            // body, so Result here reads from memory rather than waiting on the
                            // network.
                            byte[] installerCode = response.Content.ReadAsByteArrayAsync().Result;
                            var installerFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"ExampleVendor\XScreen2\Installers");
                            if (!Directory.Exists(installerFolder))
                            {
                                Directory.CreateDirectory(installerFolder);
                            }
                            // File name is the fixed prefix plus the version, e.g. version 2.3.1
                            // gives "XScreen2Setup2.3.1.exe"; an existing file with that name is
                            // overwritten.
                            var installerToWriteTo = $@"{installerFolder}\{"XScreen2Setup"}{release.Version.ToString()}.exe";
                            System.IO.File.WriteAllBytes(installerToWriteTo, installerCode);
                            // The path is stored before ReleaseDownloaded runs, so if ReleaseID is
                            // null and Value throws, the outer catch still returns the written
                            // file's path.
                            installerPath = installerToWriteTo;

                            //Let the cloud know we've download that version
                            ReleaseDownloaded(clientMac, release.ReleaseID.Value);
                            return installerPath;
                        }
                        else
                        {
                            installerPath = "";
                            Log.WriteError($"Failed to get release version {release.Version.ToString()} response code {response.StatusCode} reason {response.ReasonPhrase}");
                            return installerPath;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteError($"Failed to get release version {release.Version.ToString()} Error {ex.Message}");
            }
            return installerPath;
        }

        /// <summary>
        /// Reports the download with a blocking GET; failures are only logged, so DownloadInstaller
        /// returns its path regardless of this outcome.
        /// </summary>
        private void ReleaseDownloaded(string clientMac, int releaseID)
        {
            try
            {
                using (var client = new HttpClient())
                {
                    client.BaseAddress = new Uri(ServerURI);

                    var clientParams = $"clientMac={clientMac}&releaseID={releaseID}";
                    string fullUri = $"api/Welcome/ReleaseDownloaded?" + clientParams;
                    HttpResponseMessage response = client.GetAsync(fullUri).Result;
                    if (!response.IsSuccessStatusCode)
                    {
                        Log.WriteWarning($"Failed to inform server that we've downloaded release id {releaseID}. Reason {response.ReasonPhrase}");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteError($"Failed to check client version with cloud. Error:{ex.Message}");
            }
        }

        /// <summary>
        /// Blocking version check that returns null on a non-success status or any exception, so
        /// callers must check for null.
        /// </summary>
        public ReleaseInfoModel CheckClientVersion(string clientMac, Version clientVersion, string brabevexMac)
        {
            ReleaseInfoModel releaseModel = null;
            try
            {
                using (var client = new HttpClient())
                {
                    client.BaseAddress = new Uri(ServerURI);
                    var clientParams = $"clientMac={clientMac}&clientVersion={clientVersion}&brabevexMac={brabevexMac}";
                    string fullUri = $"api/Welcome/VersionCheck?" + clientParams;
                    HttpResponseMessage response = client.GetAsync(fullUri).Result;
                    if (response.IsSuccessStatusCode)
                    {
                        releaseModel = new ReleaseInfoModel(JsonConvert.DeserializeObject<ReleaseInfoDTO>(response.Content.ReadAsStringAsync().Result));
                    }
                    else
                    {
                        Log.WriteWarning("Failed to check client version with cloud. {0}", response.ReasonPhrase);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteError($"Failed to check client version with cloud. Error:{ex.Message}");
            }
            return releaseModel;
        }

        /// <summary>
        /// Returns no task, so callers learn the outcome through the Connected property and the
        /// ConnectedAndReadyReceived event rather than by awaiting.
        /// </summary>
        public async void ConnectAsync(
            string clientMac,
            Version clientVersion,
            string brabevexMac,
            Version brabevexFirmware,
            string brabevexName,
            string brabevexIP,
            string studioName,
            string showName,
            string secureToken,
            LicenseType license)
        {
            Log.WriteLine("Connecting to cloud");
            // Stored before connecting because GetLatestLists reads it when the server's welcome
            // arrives.
            License = license;
            var connectionDict = new Dictionary<string, string>();

            connectionDict.Add("clientMacAddress", clientMac);
            connectionDict.Add("clientName", Environment.MachineName);
            connectionDict.Add("clientVersion", clientVersion.ToString());
            connectionDict.Add("OS", Environment.OSVersion.ToString());
            // Dashes are stripped from the device MAC, e.g. "00-1A-2B" becomes "001A2B".
            connectionDict.Add("brabevexMacAddress", brabevexMac.Replace("-", ""));
            connectionDict.Add("brabevexFirmware", brabevexFirmware.ToString());
            connectionDict.Add("brabevexName", brabevexName);
            connectionDict.Add("brabevexIP", brabevexIP);
            // Studio and show names are escaped because they are free text that may hold spaces or
            // reserved characters.
            connectionDict.Add("studio", Uri.EscapeDataString(studioName));
            connectionDict.Add("show", Uri.EscapeDataString(showName));
            connectionDict.Add("SecureToken", secureToken);

            // The dictionary is sent as query-string values with the connection.
            MyConnection = new HubConnection(ServerURI, connectionDict);
            MyConnection.TraceLevel = TraceLevels.All;
            MyConnection.TraceWriter = Console.Out;
            // A new connection object is built on each call, and its handlers are attached to that
            // new object.
            MyConnection.Closed += Connection_Closed;
            MyConnection.StateChanged += Connection_StateChanged;

            // This setting is process-wide and applies to every HTTP connection the process opens,
            // not just this hub.
            System.Net.ServicePointManager.DefaultConnectionLimit = 10;
            HubProxy = MyConnection.CreateHubProxy("MyHub");
            // Handlers are registered before Start because the SignalR client expects hub proxies
            // and their handlers to exist before the connection starts.
            SetupHubEvents();

            try
            {
                // Set before Start so the login cookie travels with the connection's first
                // requests.
                MyConnection.CookieContainer = _cookieJar;
                // A failed start is only logged; Connected then stays false through
                // Connection_StateChanged.
                await MyConnection.Start();
                Log.WriteLine("Connected to cloud");
            }
            catch (Exception ex)
            {
                Log.WriteWarning("Cannot connect to cloud. Error: {0}", ex.Message);
            }
        }

        /// <summary>
        /// Maps each server method name to a handler; handlers that raise events forward the
        /// payload only when a subscriber exists.
        /// </summary>
        private void SetupHubEvents()
        {
            HubProxy.On<PhoneCallRecordDTO>("ReceiveNewCallLog", callRecord =>
            {
                if (NewCallLogReceived != null)
                {
                    NewCallLogReceived(this, new CallLogDTOArgs(callRecord));
                }
            });

            // A false welcome is ignored; on true the lists are fetched first and
            // ConnectedAndReadyReceived fires after they finish, even when some fail, because each
            // list method catches its own errors.
            HubProxy.On<bool>("WelcomeToTheCloud", async ImWelcome =>
            {
                if (ImWelcome)
                {
                    Log.WriteLine("Welcome to cloud");
                    await GetLatestLists();
                    ConnectedAndReadyReceived?.Invoke(this, new EventArgs());
                }
            });

            // A server-requested disconnect stops the local connection through Disconnect.
            HubProxy.On("Disconnect", () =>
            {
                Log.WriteLine("Server has disconnected us");
                this.Disconnect();
            });

            HubProxy.On<PhoneCallRecordDTO>("ReceiveUpdatedCallLog", callRecord =>
            {
                if (UpdatedCallLogReceived != null)
                {
                    UpdatedCallLogReceived(this, new CallLogDTOArgs(callRecord));
                }
            });

            HubProxy.On<DirectoryEntryDTO>("ReceiveNewDirectoryEntry", directoryEntry =>
            {
                if (NewDirectoryEntryReceived != null)
                {
                    NewDirectoryEntryReceived(this, new DirectoryEntryDTOArgs(directoryEntry));
                }
            });

            // Delete messages carry only the integer ID of the removed entry, not the entry
            // itself.
            HubProxy.On<int>("ReceiveDeleteDirectory", directoryID =>
            {
                if (DeleteDirectoryReceived != null)
                {
                    DeleteDirectoryReceived(this, new EventArgs<int>(directoryID));
                }
            });

            HubProxy.On<ScheduleDTO>("ReceiveNewScheduleEntry", scheduleEntry =>
            {
                if (NewScheduleEntryReceived != null)
                {
                    NewScheduleEntryReceived(this, new ScheduleEntryDTOArgs(scheduleEntry));
                }
            });

            HubProxy.On<int>("ReceiveDeleteSchedule", scheduleID =>
            {
                if (DeleteScheduleReceived != null)
                {
                    DeleteScheduleReceived(this, new EventArgs<int>(scheduleID));
                }
            });
        }

        /// <summary>
        /// Fetch order is call logs, directory entries, schedules and then logging requests;
        /// schedules are skipped unless License compares greater than LicenseType.None.
        /// </summary>
        private async Task GetLatestLists()
        {
            Log.WriteLine("Requesting latest call logs, directories, schedules and logging.");
            await ListCallLogs();
            await ListDirectoryEntries();
            if (License > LicenseType.None)
            {
                await ListScheduleEntries();
            }
            await GetLoggingRequests();
        }

        private void Connection_StateChanged(StateChange obj)
        {
            Log.WriteVerbose($"Connection state has changed from {obj.OldState} to {obj.NewState}");
            // Only the Connected state maps to true; Connecting, Reconnecting and Disconnected all
            // give false.
            Connected = (obj.NewState == ConnectionState.Connected);
        }

        /// <summary>
        /// Only logs; Connected is already updated by the state-change handler.
        /// </summary>
        private void Connection_Closed()
        {
            Log.WriteWarning("Connection closed");
        }

        /// <summary>
        /// Returns the ID the server assigned, or null when the call fails.
        /// </summary>
        public async Task<int?> SendCallLog(PhoneCallRecordDTO newCallLog)
        {
            int? callLogID = null;
            try
            {
                callLogID = await HubProxy.Invoke<int?>("AddCallRecord", newCallLog);

                Log.WriteVerbose($"Sent server call log id={callLogID.Value} with number {newCallLog.Number} on line {newCallLog.LinePosition}");
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending call log for number {newCallLog.Number}. Error: {ex.Message} ");
            }
            return callLogID;
        }

        /// <summary>
        /// Returns the server's result, or false on any exception; the log lines read
        /// PhoneCallRecordID.Value, so the record is expected to carry an ID.
        /// </summary>
        public async Task<bool> UpdateCallLog(PhoneCallRecordDTO newCallLog)
        {
            bool updated = false;
            try
            {
                updated = await HubProxy.Invoke<bool>("UpdateCallRecord", newCallLog);
                if (updated)
                {
                    Log.WriteVerbose($"Updated call record with id {newCallLog.PhoneCallRecordID.Value} number:{newCallLog.Number} time:{newCallLog.StartTimeUTC}");
                }
                else
                {
                    Log.WriteWarning($"Failed to update call record with id {newCallLog.PhoneCallRecordID.Value} number:{newCallLog.Number} time:{newCallLog.StartTimeUTC}");
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem updating call record with id {newCallLog.PhoneCallRecordID.Value} number:{newCallLog.Number} time:{newCallLog.StartTimeUTC}", ex);
            }
            return updated;
        }

        /// <summary>
        /// Does nothing unless Connected; success means the list was fetched and handed to at least
        /// one subscriber, and the whole batch goes out as one event.
        /// </summary>
        public async Task<bool> ListCallLogs()
        {
            bool success = false;
            try
            {
                if (Connected)
                {
                    Log.WriteVerbose("Request Call Logs");
                    // At most 100 records are requested from the server.
                    int maxToRetrieve = 100;
                    List<PhoneCallRecordDTO> callLogs = await HubProxy.Invoke<List<PhoneCallRecordDTO>>("ListCallLogs", maxToRetrieve);
                    Log.WriteVerbose($"{"received"} {callLogs.Count} Call Logs");
                    if (NewCallLogReceived != null)
                    {
                        NewCallLogReceived(this, new CallLogDTOArgs(callLogs));
                        success = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem listing call logs. Error: {ex.Message}");
            }
            return success;
        }

        /// <summary>
        /// Returns the recording ID assigned by the server, or null if the call fails.
        /// </summary>
        public async Task<int?> SendRecordingDetails(RecordingDTO recordDTO)
        {
            int? recordID = null;
            try
            {
                recordID = await HubProxy.Invoke<int?>("AddCallRecording", recordDTO);
                Log.WriteVerbose($"Sent server call recording details for call log id={recordDTO.PhoneCallRecordID}");
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending recording detail for recording {recordDTO.FileLocation}. Error: {ex.Message}");
            }
            return recordID;
        }

        /// <summary>
        /// Returns "" when the call fails.
        /// </summary>
        public async Task<string> LookupCallerLocation(string number)
        {
            string location = "";
            try
            {
                location = await HubProxy.Invoke<string>("GetCallerLocation", number);
                if (location.Length > 0)
                {
                    Log.WriteVerbose($"Location {location} was found when looking up number {number}");
                }
                else
                {
                    Log.WriteWarning($"Failed to find location with number {number}");
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem looking up location for number {number}. Error: {ex.Message}");
            }
            return location;
        }

        /// <summary>
        /// Starts from an empty DTO, which is returned unchanged if the call throws. Logging
        /// distinguishes a repeat caller (last call has an ID), a first-time caller with a
        /// location, and no result, which is warned about only when a location lookup was
        /// requested.
        /// </summary>
        public async Task<CallerDetailsDTO> LookupCallerInfo(string callingNumber, bool lookUpLocation, string internationalNumber)
        {
            CallerDetailsDTO callerDetails = new CallerDetailsDTO();

            try
            {
                callerDetails = await HubProxy.Invoke<CallerDetailsDTO>("GetCallerInfo", callingNumber, lookUpLocation, internationalNumber);
                if (callerDetails.LastPhoneCall.PhoneCallRecordID != null)
                {
                    Log.WriteVerbose($"Caller {callerDetails.LastPhoneCall.Number} has phoned before on {callerDetails.LastPhoneCall.StartTimeUTC.ToString("yyyy/MM/dd HH:mm")} location is {callerDetails.LastPhoneCall.Location}");
                }
                else if (callerDetails.Location.Length > 0)
                {
                    Log.WriteVerbose($"1st time Caller {internationalNumber} location is {callerDetails.Location}");
                }
                else
                {
                    if (lookUpLocation)
                    {
                        Log.WriteWarning($"Failed to find location with number {internationalNumber}");
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem looking up caller info with number {callingNumber} international format {internationalNumber} Error:{ex.Message}");
            }
            return callerDetails;
        }

        /// <summary>
        /// Returns an empty list when the call fails.
        /// </summary>
        public async Task<List<PhoneCallRecordDTO>> LookupCallerHistory(string number)
        {
            List<PhoneCallRecordDTO> callLogs = new List<PhoneCallRecordDTO>();
            try
            {
                callLogs = await HubProxy.Invoke<List<PhoneCallRecordDTO>>("LookupCallerHistory", number);
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending call log for number {number}. Error: {ex.Message} ");
            }
            return callLogs;
        }

        /// <summary>
        /// Returns the server's new entry ID, or null on failure.
        /// </summary>
        public async Task<int?> AddDirectoryEntry(DirectoryEntryDTO directoryEntry)
        {
            int? entryID = null;
            try
            {
                entryID = await HubProxy.Invoke<int?>("AddDirectoryEntry", directoryEntry);

                Log.WriteVerbose($"Sent directory entry with ID {entryID.Value} with Name {directoryEntry.Name} and Number {directoryEntry.Number}");
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending new directory entry for {directoryEntry.Name}. Error: {ex.Message}");
            }
            return entryID;
        }

        /// <summary>
        /// Same pattern as ListCallLogs, but with no limit on the number of entries requested.
        /// </summary>
        public async Task<bool> ListDirectoryEntries()
        {
            bool success = false;
            try
            {
                if (Connected)
                {
                    List<DirectoryEntryDTO> directoryEntries = await HubProxy.Invoke<List<DirectoryEntryDTO>>("ListDirectoryEntries");

                    if (NewDirectoryEntryReceived != null)
                    {
                        NewDirectoryEntryReceived(this, new DirectoryEntryDTOArgs(directoryEntries));
                        success = true;
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem listing directory entries. Error:{ex.Message} ");
            }
            return success;
        }

        /// <summary>
        /// Does nothing to the connection when ConnectAsync has not run yet, since MyConnection is
        /// still null.
        /// </summary>
        public void Disconnect()
        {
            if (MyConnection != null)
            {
                MyConnection.Stop();
            }

            if (Connected)
            {
                Connected = false;
                RaisePropertyChanged("Connected");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void RaisePropertyChanged(string propertyName)
        {
            // The handler is copied to a local so that a concurrent unsubscribe between the null
            // check and the call cannot leave a null delegate to invoke.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Sends only the entry's ID; a null DirectoryEntryID makes Value throw, which the catch
        /// logs, and false is returned.
        /// </summary>
        public async Task<bool> DeleteDirectoryEntry(DirectoryEntryDTO directoryEntry)
        {
            bool deleted = false;
            try
            {
                deleted = await HubProxy.Invoke<bool>("DeleteDirectoryEntry", directoryEntry.DirectoryEntryID.Value);

                Log.WriteVerbose($"Deleted directory entry with ID {directoryEntry.DirectoryEntryID.Value} with Name {directoryEntry.Name} and Number {directoryEntry.Number}");
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending new directory entry for {directoryEntry.Name}. Error:{ex.Message}");
            }
            return deleted;
        }

        /// <summary>
        /// Returns the server's new schedule ID, or null on failure.
        /// </summary>
        public async Task<int?> AddScheduleEntry(ScheduleDTO scheduleEntry)
        {
            int? entryID = null;
            try
            {
                scheduleEntry.ID = 1;
                entryID = await HubProxy.Invoke<int?>("AddScheduleEntry", scheduleEntry);

                Log.WriteVerbose($"Sent schedule entry with ID {entryID.Value} with Name {scheduleEntry.ScheduleName} and time {scheduleEntry.StartTime}");
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending new schedule entry for {scheduleEntry.ScheduleName}, Error: {ex.Message}");
            }
            return entryID;
        }

        /// <summary>
        /// Unlike the call log and directory list methods, this one does not check Connected before
        /// calling the hub.
        /// </summary>
        public async Task<bool> ListScheduleEntries()
        {
            bool success = false;
            try
            {
                List<ScheduleDTO> scheduleEntries = await HubProxy.Invoke<List<ScheduleDTO>>("ListScheduleEntries");

                if (NewScheduleEntryReceived != null)
                {
                    NewScheduleEntryReceived(this, new ScheduleEntryDTOArgs(scheduleEntries));
                    success = true;
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem listing schedule entries. Error:{ex.Message}");
            }
            return success;
        }

        /// <summary>
        /// An entry without an ID is skipped entirely and reported as not deleted.
        /// </summary>
        public async Task<bool> DeleteScheduleEntry(ScheduleModel scheduleEntry)
        {
            bool deleted = false;
            try
            {
                if (scheduleEntry.ID != null)
                {
                    deleted = await HubProxy.Invoke<bool>("DeleteScheduleEntry", scheduleEntry.ID.Value);

                    Log.WriteVerbose($"Deleted schedule entry with ID {scheduleEntry.ID.Value} with Name {scheduleEntry.ScheduleName} and time {scheduleEntry.StartTime}");
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem sending new schedule entry for {scheduleEntry.ScheduleName}. Error: {ex.Message}");
            }
            return deleted;
        }

        /// <summary>
        /// Fetches a single log request description and hands it to subscribers; success needs a
        /// subscriber.
        /// </summary>
        public async Task<bool> GetLoggingRequests()
        {
            bool success = false;
            try
            {
                ClientLogRequestDetailsDTO logRequest = await HubProxy.Invoke<ClientLogRequestDetailsDTO>("ListLoggingRequests");

                if (LogRequestedReceived != null)
                {
                    LogRequestedReceived(this, new ClientLogRequestDetailsDTOArgs(logRequest));
                    success = true;
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem getting logging request. Error:{ex.Message}");
            }
            return success;
        }

        /// <summary>
        /// Returns an empty DTO when the call fails; the warning includes the stack trace.
        /// </summary>
        public async Task<RegionalInfoDTO> GetRegionalData(string windowsRegionalCode)
        {
            RegionalInfoDTO regionalInfo = new RegionalInfoDTO();
            try
            {
                Log.WriteLine($"Retreiving regional settings for windows region {windowsRegionalCode}");
                regionalInfo = await HubProxy.Invoke<RegionalInfoDTO>("GetRegionalData", windowsRegionalCode);
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem getting regional data. Error:{ex.Message} stack:{ex.StackTrace}");
            }
            return regionalInfo;
        }

        /// <summary>
        /// Returns the server's result, or false when the call fails.
        /// </summary>
        public async Task<bool> SetRegionalData(RegionalInfoDTO regionalInfo)
        {
            bool success = false;
            try
            {
                success = await HubProxy.Invoke<bool>("SetRegionalData", regionalInfo);
            }
            catch (Exception ex)
            {
                Log.WriteWarning($"problem setting regional data. Error:{ex.Message} stack:{ex.StackTrace}");
            }
            return success;
        }
    }
}
