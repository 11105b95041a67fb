/*
 * Runs a line-based ASCII command session over TCP. Connect opens the socket, reads the server
 * capabilities and logs in. SendMessage tags each command with "$trxi=N" and records it in a
 * shared table keyed by N. The socket's receive handler splits incoming text into CRLF lines,
 * strips the tag, resolves the matching entry by reply prefix and raises OnDataReceived for every
 * line. Waiting senders poll their entry under one lock until it resolves or the wait ends, while
 * connection changes start or stop a 30-second ping whose failure disconnects.
 */
using System;
using System.Collections.Generic;

namespace VelroTo.VX {
    /// <summary>
    /// The TCP socket, the transaction counter and the pending table are owned per instance. The
    /// static Log is shared by all instances.
    /// </summary>
    public class VxTcpClient : IDisposable {
        /// <summary>
        /// Held for the whole of a send-and-wait. SendMessage takes it again on the same thread,
        /// which works because Monitor locks are reentrant. Other senders therefore queue until the
        /// current wait ends.
        /// </summary>
        private object _commWaitProviderLock = new object();

        /// <summary>
        /// Pending commands keyed by transaction id. The receive handler resolves an entry and a
        /// waiting sender reads it back, so every access from a sender goes through
        /// _commWaitProviderLock. The receive handler cannot take that lock while a sender waits
        /// in it, so the table itself is a concurrent one.
        /// </summary>
        private readonly IDictionary<int, VxMessageInfo> _commWaitProvider = new System.Collections.Concurrent.ConcurrentDictionary<int, VxMessageInfo>();
        public const int VX_SERVER_PORT = 20518;

        /// <summary>
        /// Starts as Undefined and is set once by GetSystemDetails from the server_id reply.
        /// </summary>
        public enum BrabevexSystemType {
            Undefined = 0,
            VX = 1,
            HX6 = 2,
            IQ6 = 3
        } 

        /// <summary>
        /// Per-instance id that ToString puts into every log line, so that interleaved logs of
        /// several clients can be told apart.
        /// </summary>
        internal readonly Guid Guid = Guid.NewGuid();
        public BrabevexSystemType SystemType = BrabevexSystemType.Undefined;
        /// <summary>
        /// Fires every 30 seconds while connected with PerformAutoPing on, driving a ping with a
        /// 3-second wait.
        /// </summary>
        private System.Timers.Timer _pingTimeout = new System.Timers.Timer(30000);
        /// <summary>
        /// When true, outgoing commands reuse the same id and the receive handler ignores "$trxi"
        /// tags, resolving every reply against table key 0.
        /// </summary>
        public bool SuppressTransactionIdCheck = false;
        
        /// <summary>
        /// Last id issued. It starts at 0, which the receive handler treats as "no tagged id", and
        /// it wraps to 1 rather than reaching int.MaxValue.
        /// </summary>
        private int _transactionId = 0;
        /// <summary>
        /// Does not bound any wait; its value is only passed into VxSendTimeoutException.
        /// </summary>
        private TimeSpan _sendTimeout = TimeSpan.Zero;

        protected bool _isConnected = false;
        private System.Net.IPAddress _ipAddress;
        private string _userName;
        private string _password;
        private Net.TcpClient _vxClient;
        /// <summary>
        /// Holds the result of the last SendMessageWaitResponse that returned without throwing.
        /// </summary>
        private string _lastResponse;
        private System.Timers.Timer _tryForDataAfterInitial;
        private EventHandler _connectionStateChanged;
        private EventHandler<VxTcpClientDataRecievedEventArgs> _dataReceived;
        private bool _serverCapsContainsI;
        private string _serverInfo;
        /// <summary>
        /// Read only when the connection state changes, so toggling it takes effect at the next
        /// change.
        /// </summary>
        private bool _autoPingEnabled;

        public static Common.SwitchLog Log = new Common.SwitchLog("VX", "VX", System.Diagnostics.TraceLevel.Info, Common.Log.Instance);

        public bool ServerCapsContainsI {
            get { return _serverCapsContainsI; }
            set { _serverCapsContainsI = value; }
        }

        public string ServerInfo {
            get { return _serverInfo; }
            set { _serverInfo = value; }
        }


        /// <summary>
        /// An empty or null userName throws ArgumentNullException. The password is stored as given
        /// and is only sent at Connect.
        /// </summary>
        public VxTcpClient(System.Net.IPAddress address, string userName, string password) {
            Log.WriteLine("Creating new VxTcpClient - guid = {0}", Guid);
            _pingTimeout.Elapsed += _pingTimeout_Elapsed;
            if (string.IsNullOrEmpty(userName))
                throw new ArgumentNullException("userName", "You can't provide a null username for the VX server.");
            Log = new Common.SwitchLog("VX", "VX", System.Diagnostics.TraceLevel.Info, Common.Log.Instance);
            _ipAddress = address;
            _userName = userName;
            _password = password;
        }

        /// <summary>
        /// Runs on a timer thread. A missing pong within 3 seconds, or a failure reply, makes
        /// SendMessageWaitResponse throw; the link is then torn down and listeners get a false
        /// state change.
        /// </summary>
        private void _pingTimeout_Elapsed(object sender, System.Timers.ElapsedEventArgs e) {
            try {
                SendMessageWaitResponse("ping cc", "pong cc", "ack cc", TimeSpan.FromSeconds(3));
            }
            catch (Exception ex) {
                Log.WriteWarning("{0} - ping failed - {1}", this, ex.Message);
                Disconnect();
                RaiseConnectionStateChanged(false);
            }
        }

        #region IDisposable methods

        /// <summary>
        /// The ping timer is disposed before the socket, so no ping can start on a link being
        /// closed.
        /// </summary>
        public virtual void Dispose() {
            Log.WriteLine("{0} - Calling Dispose", this);
            _pingTimeout.Dispose();
            Disconnect();
        }

        /// <summary>
        /// Queries the unit only while SystemType is Undefined. SystemType is set to VX before the
        /// query, so a throwing query still leaves VX and later calls return early. An unrecognised
        /// server_id is logged and also keeps VX.
        /// </summary>
        public void GetSystemDetails() {

            if (SystemType != BrabevexSystemType.Undefined) return;

            SystemType = BrabevexSystemType.VX;

            string _serverId = SendMessageWaitResponse("get cc server_id", "indi cc", "ack cc", TimeSpan.FromSeconds(3));

            // Keeps only the text after "server_id=", e.g. 'server_id="Brabevex HX6"' becomes 'Brabevex
            // HX6' once the quotes are stripped.
            if (_serverId.Contains("server_id=")) {
                _serverId = _serverId.Substring(_serverId.IndexOf("server_id=", StringComparison.Ordinal) + "server_id=".Length);
            }

            //remove " if needed
            _serverId = _serverId.Replace("\"", "");

            // Matching is case-insensitive against the three known server_id names, with quotes
            // already stripped.
            switch (_serverId.ToLower()) {

                case "vx engine":
                    SystemType = BrabevexSystemType.VX;
                    break;
                case "brabevex hx6":
                    SystemType = BrabevexSystemType.HX6;
                    break;
                case "brabevex iq6":
                    SystemType = BrabevexSystemType.IQ6;
                    break;
                default:
                    Log.WriteWarning("Unknown system type of {0}, default to Vx settings.", _serverId);
                    break;
            }
        }
        #endregion

        #region Public Properties
        public virtual bool PerformAutoPing {
            get { return _autoPingEnabled; }
            set { _autoPingEnabled = value; }
        }

        public string LastResponse {
            get { return _lastResponse; }
        }

        public TimeSpan SendTimeout {
            get { return _sendTimeout; }
            set { _sendTimeout = value; }
        }

        public Net.TcpClient TcpClient {
            get { return _vxClient; }
        }

        /// <summary>
        /// The setter raises the state-change event only on a real change. Connect and Disconnect
        /// write the field directly and raise it themselves where they need to.
        /// </summary>
        public bool IsConnected {
            get { return _isConnected; }
            protected set {
                if (_isConnected != value) {
                    _isConnected = value;
                    RaiseConnectionStateChanged(value);
                }
            }
        }

        #endregion

        #region events

        /// <summary>
        /// Lock-free subscribe and unsubscribe: the new delegate list is swapped in with
        /// CompareExchange, and the loop retries if another thread changed the field in between.
        /// </summary>
        public event EventHandler OnConnectionStateChanged {
            add {
                EventHandler eventHandler = _connectionStateChanged;
                EventHandler comparand;
                do {
                    comparand = eventHandler;
                    var handler = (EventHandler)Delegate.Combine(comparand, value);
                    eventHandler = System.Threading.Interlocked.CompareExchange(ref _connectionStateChanged, handler, comparand);
                }
                while (eventHandler != comparand);
            }
            remove {
                EventHandler eventHandler = _connectionStateChanged;
                EventHandler comparand;
                do {
                    comparand = eventHandler;
                    var handler = (EventHandler)Delegate.Remove(comparand, value);
                    eventHandler = System.Threading.Interlocked.CompareExchange(ref _connectionStateChanged, handler, comparand);
                }
                while (eventHandler != comparand);
            }
        }

        /// <summary>
        /// Same compare-and-swap loop as OnConnectionStateChanged, for the per-line data event.
        /// </summary>
        public event EventHandler<VxTcpClientDataRecievedEventArgs> OnDataReceived {
            add {
                EventHandler<VxTcpClientDataRecievedEventArgs> eventHandler = _dataReceived;
                EventHandler<VxTcpClientDataRecievedEventArgs> comparand;
                do {
                    comparand = eventHandler;
                    var handler = (EventHandler<VxTcpClientDataRecievedEventArgs>)Delegate.Combine(comparand, value);
                    eventHandler = System.Threading.Interlocked.CompareExchange(ref _dataReceived, handler, comparand);
                }
                while (eventHandler != comparand);
            }
            remove {
                EventHandler<VxTcpClientDataRecievedEventArgs> eventHandler = _dataReceived;
                EventHandler<VxTcpClientDataRecievedEventArgs> comparand;
                do {
                    comparand = eventHandler;
                    var handler = (EventHandler<VxTcpClientDataRecievedEventArgs>)Delegate.Remove(comparand, value);
                    eventHandler = System.Threading.Interlocked.CompareExchange(ref _dataReceived, handler, comparand);
                }
                while (eventHandler != comparand);
            }
        }
        #endregion

        #region internal Properties
        internal System.Net.IPAddress Address {
            get { return _ipAddress; }
        }
        #endregion

        #region Protected Methods

        /// <summary>
        /// Called on every connect, ping failure and socket close. The ping timer runs only while
        /// connected with auto ping on; any other call stops it. Subscribers are read once into a
        /// local, so an unsubscribe during the call cannot null the delegate.
        /// </summary>
        protected virtual void RaiseConnectionStateChanged(bool isConnected) {
            if (isConnected && PerformAutoPing) {
                _pingTimeout.Start();
            }
            else {
                _pingTimeout.Stop();
            }
            var evt = _connectionStateChanged;
            if (evt != null) evt(this, EventArgs.Empty);
        }

        public override string ToString() { return string.Format("VxTcpClient {0}", Guid); }

        /// <summary>
        /// Returns an empty string when there is no socket or the query fails; the error is logged,
        /// not thrown.
        /// </summary>
        public string GetMacAddress(char delimiter) {

            string _mac = string.Empty;

            if (_vxClient != null) {
                try {

                    string _response = SendMessageWaitResponse("get cc uid", "indi cc uid=", "ack cc", TimeSpan.FromSeconds(3));

                    _response = _response.Replace("\"", "");
                    if (!string.IsNullOrEmpty(_response)) {
                        // Inserts the delimiter after every second character except the last. For
                        // example, "A1B2C3" with ':' gives "A1:B2:C3": delimiters follow i = 1 and
                        // 3, but not i = 5, which is the final index.
                        for (int i = 0; i < _response.Length; i++) {
                            _mac += _response[i];

                            if (i % 2 != 0 && i < _response.Length - 1) {
                                _mac += delimiter;
                            }
                        }
                    }
                }
                catch (Exception ex) {

                    Log.WriteError("Error retrieving MAC Address - {0}", ex.ToString());
                }
            }

            return _mac;

        }

        /// <summary>
        /// Handlers are detached before disposal, so the old socket can no longer call back into
        /// this object. No state-change event is raised here, and a dispose error is swallowed so
        /// teardown always completes.
        /// </summary>
        public virtual void Disconnect() {
            if (_vxClient != null) {
                Log.WriteLine("{0} - Disconnecting", this);
                _vxClient.DataReceived -= _vxClient_DataReceived;
                _vxClient.DataSent -= _vxClient_DataSent;
                _vxClient.Disconnected -= _vxClient_Disconnected;
                try {
                    _vxClient.Dispose();
                }
                catch { /*ignore*/ }
                _vxClient = null;
                _isConnected = false;
            }
        }

        /// <summary>
        /// Returns the id written into the message. For example, a second command "get cc uid" goes
        /// out as "get cc uid $trxi=2" followed by CRLF.
        /// </summary>
        public int SendMessage(VxMessageInfo msgInfo) {
            lock (_commWaitProviderLock) {
                // With the check suppressed the counter stays put and the table is cleared, so at
                // most the new entry is pending.
                if (!SuppressTransactionIdCheck) {
                    _transactionId++;
                }
                else {
                    _commWaitProvider.Clear();
                }

                // Id int.MaxValue is replaced by 1, so tagged ids stay in 1..int.MaxValue-1 and
                // never collide with 0.
                if (_transactionId == int.MaxValue) {
                    _transactionId = 1;
                }


                msgInfo.ID = _transactionId;
                msgInfo.Message = string.Format("{0} $trxi={1}", msgInfo.Message, _transactionId.ToString());

                // Registered before the bytes go out, so a fast reply always finds its entry. Add
                // throws if the id is still pending.
                _commWaitProvider.Add(msgInfo.ID, msgInfo);

                Log.WriteVerbose("{0} - Sending: {1}", this, MaskPassword(msgInfo.ToString()));

                // Without a socket the entry is still registered and the id returned, but nothing
                // is sent.
                if (_vxClient != null) {
                    _vxClient.SendPacket(System.Text.ASCIIEncoding.ASCII.GetBytes(msgInfo.Message + "\r\n"));
                }

                return msgInfo.ID;
            }
        }

        /// <summary>
        /// The entry is marked before it is sent, so the reply, however fast, removes it.
        /// </summary>
        public void SendMessage(string message, string successPrefix = "", string failurePrefix = "") {

            var msgInfo = new VxMessageInfo(message, successPrefix, failurePrefix) { ResponseStatus = VxResponseStatus.FireAndForget };
            SendMessage(msgInfo);
            Log.WriteVerbose("marking message {0} as fire & forget", msgInfo.ToString());
        }

        /// <summary>
        /// Returns the reply text after successPrefix. A failure-prefix reply throws
        /// VxResponseException, and no resolution within waitTime throws VxSendTimeoutException. A
        /// reply matching neither prefix is marked Error and yields an empty string. The entry is
        /// always removed before returning or throwing.
        /// </summary>
        public string SendMessageWaitResponse(string message, string successPrefix, string failurePrefix, TimeSpan waitTime) {

            string returnValue = string.Empty;

            lock (_commWaitProviderLock) {
                VxMessageInfo msgInfo = new VxMessageInfo(message, successPrefix, failurePrefix);
                DateTime sendTime = DateTime.Now;
                int transactionIdSent = SendMessage(msgInfo);

                // Busy-polls the shared entry, which the receive handler updates on its own
                // thread. The loop ends on any status other than Incomplete or once waitTime has
                // elapsed.
                while (TimeSpan.FromTicks(DateTime.Now.Ticks - sendTime.Ticks).TotalSeconds < waitTime.TotalSeconds
                       && _commWaitProvider[transactionIdSent].ResponseStatus == VxResponseStatus.Incomplete) {
                }
                msgInfo = _commWaitProvider[transactionIdSent];
                _commWaitProvider.Remove(transactionIdSent);

                if (msgInfo.ResponseStatus == VxResponseStatus.Completed || msgInfo.ResponseStatus == VxResponseStatus.Failed) {
                    if (msgInfo.Success != null && msgInfo.Success.Value == true)
                        returnValue = msgInfo.Response;
                    else if (msgInfo.Success != null && msgInfo.Success.Value == false) {
                        Log.WriteError(string.Format("Command {0} has failed with the response {1}", MaskPassword(message), msgInfo.Response));
                        throw new VxResponseException(MaskPassword(msgInfo.ToString()), msgInfo.Response);
                    }
                }
                else if (msgInfo.ResponseStatus == VxResponseStatus.Incomplete) {
                    Log.WriteError(string.Format("Command {0} has timed out after waiting {1} seconds.", MaskPassword(message), waitTime.TotalSeconds));
                    throw new VxSendTimeoutException(MaskPassword(msgInfo.ToString()), _sendTimeout);
                }
                _lastResponse = returnValue;
            }

            return returnValue;
        }

        /// <summary>
        /// Waits for any reply carrying the same id and returns that whole raw line, tag included.
        /// On timeout it returns whatever Response holds and does not throw.
        /// </summary>
        public string SendMessagePassThrough(string message, TimeSpan waitTime) {
            var returnValue = string.Empty;

            lock (_commWaitProviderLock) {
                VxMessageInfo msgInfo = new VxMessageInfo(message) { ResponseStatus = VxResponseStatus.PassThrough };
                DateTime sendTime = DateTime.Now;
                int transactionIdSent = SendMessage(msgInfo);

                // The receive handler flips a pass-through entry to Completed, which ends this
                // wait.
                while (TimeSpan.FromTicks(DateTime.Now.Ticks - sendTime.Ticks).TotalSeconds < waitTime.TotalSeconds
                       && _commWaitProvider[transactionIdSent].ResponseStatus == VxResponseStatus.PassThrough) {
                }
                msgInfo = _commWaitProvider[transactionIdSent];
                _commWaitProvider.Remove(transactionIdSent);
                returnValue = msgInfo.Response;
            }

            return returnValue;
        }

        /// <summary>
        /// Splits on commas outside quotes and outside brackets. The outermost brackets are
        /// dropped, while quotes and inner commas are kept. For example, a,[b,c],"d,e" gives a |
        /// b,c | "d,e". Items are trimmed, empty ones are skipped, and null or empty input gives an
        /// empty list.
        /// </summary>
        public List<string> SplitList(string data) {
            List<string> response = new List<string>();

            if (string.IsNullOrEmpty(data))
                return response;

            string _temp = string.Empty;
            int _arrayDepth = 0;
            bool _quoteFound = false;

            try {

                foreach (char c in data) {

                    // Brackets inside quotes are text, so they do not change the depth.
                    if (!_quoteFound) {

                        if (c == '[') {
                            _arrayDepth++;
                        }
                        else if (c == ']') {
                            _arrayDepth--;
                        }
                    }

                    if (c == '"') {
                        _quoteFound = !_quoteFound;
                    }

                    if (_quoteFound) {
                        _temp += c;
                    }
                    else {
                        if (_arrayDepth == 0 && (c == ',')) {
                            if (!string.IsNullOrEmpty(_temp))
                                response.Add(_temp.Trim());

                            _temp = string.Empty;
                        }
                            //1st layer of an array found
                        else if (c == '[' && _arrayDepth <= 1) {
                        }
                            //closing of 1st layer of array found
                        else if (c == ']' && _arrayDepth < 1) {
                            //do nothing, array processing is done earlier
                        }
                        else {
                            _temp += c;
                        }
                    }
                }
                if (!string.IsNullOrEmpty(_temp))
                    response.Add(_temp.Trim());

                return response;

            }
            catch (Exception ex) {

                throw new VXParameterSplitException(data, "there was a problem splitting the data, probably a comunication problem from the server. See Inner Exception for details.", ex);
            }
        }

        /// <summary>
        /// Parses top-level name=value pairs the same way SplitList splits items. For example,
        /// logged=TRUE,user="x" gives logged to TRUE and user to x. Quotes are stripped from both
        /// sides, a name without '=' gets an empty value, and a repeated name keeps its first
        /// value.
        /// </summary>
        public Dictionary<string, string> GetParameters(string data) {
            var parameterList = new Dictionary<string, string>();

            if (string.IsNullOrEmpty(data))
                return parameterList;

            string _parameterName = string.Empty;
            string _value = string.Empty;

            bool _parsingValue = false;
            bool _quoteFound = false;
            int _arrayDepth = 0;

            try {

                foreach (char c in data) {

                    if (!_quoteFound) {

                        if (c == '[') {
                            _arrayDepth++;
                        }
                        else if (c == ']') {
                            _arrayDepth--;
                        }
                    }

                    if (c == '"') {
                        _quoteFound = !_quoteFound;
                    }

                    if (_quoteFound) {
                        if (_parsingValue)
                            _value += c;
                        else
                            _parameterName += c;
                    }
                    else {
                        if (_arrayDepth == 0 && (c == ',')) {
                            if (!string.IsNullOrEmpty(_parameterName)
                                && !parameterList.ContainsKey(_parameterName.Replace("\"", string.Empty).Trim()))
                                parameterList.Add(_parameterName.Replace("\"", string.Empty).Trim(), _value.Replace("\"", string.Empty).Trim());
                            _parameterName = _value = string.Empty;
                            _parsingValue = false;
                        }
                        else if (_arrayDepth == 0 && (c == '=')) {
                            _parsingValue = true;
                        }
                        else if (c == '[' && _arrayDepth <= 1) {
                            //do nothing 
                        }
                            //closing of 1st layer of array found
                        else if (c == ']' && _arrayDepth < 1) {
                            //do nothing, array processing is done earlier
                        }
                        else {
                            if (_parsingValue)
                                _value += c;
                            else
                                _parameterName += c;
                        }
                    }
                }
                // The last pair has no trailing comma, so it is added here.
                if (!string.IsNullOrEmpty(_parameterName) && !parameterList.ContainsKey(_parameterName.Replace("\"", string.Empty).Trim()))
                    parameterList.Add(_parameterName.Replace("\"", string.Empty).Trim(), _value.Replace("\"", string.Empty).Trim());
            }
            catch (Exception ex) {

                throw new VXParameterSplitException(data, "there was a problem splitting the data, probably a comunication problem from the server. See Inner Exception for details.", ex);
            }

            return parameterList;
        }

        /// <summary>
        /// Returns true at once when already connected. Otherwise the old socket is reset, a new
        /// one connects, and the capabilities query and the login each wait up to 3 seconds. Any
        /// exception, including a reply without a "logged" key, is logged and yields false instead
        /// of propagating.
        /// </summary>
        public virtual bool Connect() {
            Log.WriteLine("{0} - Attempting connect", this);
            if (_isConnected) {
                return true;
            }

            var connectSucceeded = false;

            Disconnect(); //reset our socket if needed
            try {
                Log.WriteLine("{0} - connecting to VX on {1}", this, _ipAddress);
                _vxClient = new Net.TcpClient(string.Empty);

                _vxClient.DataReceived += _vxClient_DataReceived;
                _vxClient.DataSent += _vxClient_DataSent;
                _vxClient.Disconnected += _vxClient_Disconnected;
                _vxClient.Connect(new System.Net.IPEndPoint(_ipAddress, VX_SERVER_PORT));

                // Capability letters arrive as server_caps="..."; ServerCapsContainsI is true when
                // an 'i' appears anywhere after the name and quotes are stripped.
                var _serverCaps = SendMessageWaitResponse("get cc server_caps", "indi cc", "???", TimeSpan.FromSeconds(3));
                Log.WriteLine("{0} - ServerCaps value = {1}", this, _serverCaps);
                _serverCaps = _serverCaps.Replace("server_caps=", string.Empty).Replace("\"", string.Empty);
                ServerCapsContainsI = _serverCaps.Contains("i");

                // The reply after "ack cc " is parsed as parameters. Login counts as good only
                // when "logged" starts with TRUE.
                var _loginResult = SendMessageWaitResponse(string.Format("login cc user=\"{0}\",password=\"{1}\"", _userName, _password), "ack cc ", "???", TimeSpan.FromSeconds(3));
                var _parameterList = GetParameters(_loginResult);

                if (!_parameterList["logged"].StartsWith("TRUE")) {
                    //login failed
                    Log.WriteError("{0} - Login failed - {1}", this, _loginResult);
                    _vxClient.Dispose();
                    _vxClient = null;
                    connectSucceeded = _isConnected = false;
                }
                else {
                    // The field is set directly and the event raised explicitly, which also starts
                    // the ping timer when auto ping is on.
                    connectSucceeded = _isConnected = true;
                    RaiseConnectionStateChanged(_isConnected);
                }
            }
            catch (System.Net.Sockets.SocketException sex) {
                switch (sex.SocketErrorCode) {

                    case System.Net.Sockets.SocketError.TimedOut:
                        Log.WriteLine("{0} - Connect failed - {1} ({2})", this, sex.SocketErrorCode, sex.Message);
                        break;
                    default:
                        Log.WriteWarning("{0} - Connect failed - {1} ({2})", this, sex.SocketErrorCode, sex.Message);
                        break;
                }
            }
            catch (Exception ex) {
                Log.WriteError("{0} - Connect failed - {1}", this, ex.ToString());
            }

            return connectSucceeded;
        }


        /// <summary>
        /// The unit closed the socket: the link is torn down and listeners are told, which starts
        /// an auto-connecting client's retries.
        /// </summary>
        private void _vxClient_Disconnected(object sender, EventArgs e) {
            // Captured before Disconnect clears the flag, so listeners hear only about a link that
            // was up.
            bool wasConnected = _isConnected;
            Disconnect();
            if (wasConnected) RaiseConnectionStateChanged(false);
        }

        private void _vxClient_DataSent(object sender, Net.DataSentEventArgs e) {
        }

        /// <summary>
        /// Handler exceptions are logged here, so one faulty subscriber cannot break the receive
        /// loop.
        /// </summary>
        public virtual void RaiseOnDataReceived(string data) {
            try {
                Log.WriteVerbose("{0} - Received: {1}", this, data);
                var evt = _dataReceived;
                if (evt != null) evt(this, new VxTcpClientDataRecievedEventArgs(data));
            }
            catch (Exception ex) { Log.WriteError(ex.ToString()); }
        }

        /// <summary>
        /// Returns defaultValue when the key is absent, so callers need not check ContainsKey.
        /// </summary>
        public static string GetParameter(Dictionary<string, string> list, string key, string defaultValue) {
            if (!list.ContainsKey(key)) {
                return defaultValue;
            }
            return list[key];
        }

        public static int GetParameter(Dictionary<string, string> list, string key, int defaultValue) {
            if (!list.ContainsKey(key)) {
                return defaultValue;
            }
            // int.Parse throws FormatException when the stored value is not an integer.
            return int.Parse(list[key]);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Replaces the quoted password value in a login command with *** so it never reaches the
        /// log.
        /// </summary>
        private static string MaskPassword(string text) {
            if (string.IsNullOrEmpty(text)) return text;
            return System.Text.RegularExpressions.Regex.Replace(text, "password=\"[^\"]*\"", "password=\"***\"");
        }

        /// <summary>
        /// Runs on the socket's receive thread. A packet may hold several CRLF-terminated lines,
        /// and each is resolved and raised on its own. An exception on one line is logged, and the
        /// remaining lines of that packet are skipped.
        /// </summary>
        private void _vxClient_DataReceived(object sender, Net.DataReceivedEventArgs e) {
            try {

                var _data = System.Text.Encoding.ASCII.GetString(e.Data);

                var responses = _data.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

                foreach (string command in responses) {
                    // Keeps only the first server_id indication seen.
                    if (string.IsNullOrEmpty(ServerInfo) && command.StartsWith("indi cc server_id")) {
                        ServerInfo = command;
                    }

                    var _adjustedData = command;

                    int _transIdInt = 0;
                    if (_adjustedData.Contains("$trxi") && !SuppressTransactionIdCheck) {
                        // For example, "ack cc logged=TRUE $trxi=7" gives the token "$trxi=7" and
                        // the id 7. The line with the token removed and trimmed becomes "ack cc
                        // logged=TRUE".
                        var _transId = _adjustedData.Substring(_adjustedData.IndexOf("$trxi")).Split(new char[] {' '})[0].Replace("$trxi=", string.Empty);

                        _transIdInt = Convert.ToInt32(_transId);
                        Log.WriteVerbose("{0} - Received data for transaction id: {1} - {2}", this, _transIdInt, _adjustedData);
                        _adjustedData = command.Replace(_adjustedData.Substring(_adjustedData.IndexOf("$trxi")).Split(new char[] {' '})[0], string.Empty).Trim();
                    }

                    // Equivalent to "suppressed, or a nonzero id". Untagged lines with the check
                    // on are only raised as events.
                    if ((!SuppressTransactionIdCheck && _transIdInt != 0) || SuppressTransactionIdCheck) {
                        if (_commWaitProvider.ContainsKey(_transIdInt)) {
                            // Fire-and-forget entries are dropped on any reply. Pass-through
                            // entries get the raw line. Other entries are matched on the raw
                            // line's prefix but answered from the stripped line, so "ack cc
                            // logged=TRUE" with prefix "ack cc " stores "logged=TRUE".
                            if (_commWaitProvider[_transIdInt].ResponseStatus == VxResponseStatus.FireAndForget) {
                                _commWaitProvider.Remove(_transIdInt);
                            }
                            else if (_commWaitProvider[_transIdInt].ResponseStatus == VxResponseStatus.PassThrough) {
                                _commWaitProvider[_transIdInt].Response = command;
                                _commWaitProvider[_transIdInt].ResponseStatus = VxResponseStatus.Completed;
                            }
                            else if (!string.IsNullOrEmpty(_commWaitProvider[_transIdInt].SuccessPrefix) && command.StartsWith(_commWaitProvider[_transIdInt].SuccessPrefix)) {
                                _commWaitProvider[_transIdInt].Response = _adjustedData.Substring(_commWaitProvider[_transIdInt].SuccessPrefix.Length);
                                _commWaitProvider[_transIdInt].Success = true;
                                _commWaitProvider[_transIdInt].ResponseStatus = VxResponseStatus.Completed;
                            }
                            else if (!string.IsNullOrEmpty(_commWaitProvider[_transIdInt].FailurePrefix) && command.StartsWith(_commWaitProvider[_transIdInt].FailurePrefix)) {
                                _commWaitProvider[_transIdInt].Response = _adjustedData.Substring(_commWaitProvider[_transIdInt].FailurePrefix.Length);
                                _commWaitProvider[_transIdInt].Success = false;
                                _commWaitProvider[_transIdInt].ResponseStatus = VxResponseStatus.Failed;
                            }
                            else {
                                _commWaitProvider[_transIdInt].ResponseStatus = VxResponseStatus.Error;
                            }
                        }
                    }

                    // Every line goes to subscribers with its transaction tag removed, whether or
                    // not it resolved a pending command.
                    RaiseOnDataReceived(_adjustedData);
                }
            }
            catch (Exception ex) {
                Log.WriteError("{0} - {1}", this.ToString(), ex.ToString());
            }

        }

        #endregion
    }
}
