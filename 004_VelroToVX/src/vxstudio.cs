#region Imports

using System;
using System.Collections.Generic;
using System.Net;

#endregion

namespace VelroTo.VX {
    /// <summary>
    /// A connection to one studio on the switcher. It selects the studio on every connect and turns
    /// incoming studio and line messages into events.
    /// </summary>
    public class VxStudio : VxTcpClientAutoConnect {
        private string description;
        private readonly int studioID;
        private string currentStudioName;
        private bool isBusy;
        private int currentShowID;
        private int previousShowID;
        private string currentShowName;
        private int numberOfLines;
        private int numberOfHybrids;
        private int numberOfFixedHybrids;
        private List<string> lineList;
        /// <summary>
        /// Filled only from "blocked=" messages. A line never reported here is treated as
        /// unblocked.
        /// </summary>
        protected Dictionary<int, bool> lineBlocks = new Dictionary<int, bool>();
        private string comment;
        #region Events Declaration
        //Studio Layer Events Declaration
        /// <summary>
        /// Event triggered whenever a line comment changes
        /// </summary>
        public event EventHandler<VxStudioLineCommentChangedEventArgs> OnCommentChanged;
        /// <summary>
        /// Event triggered when a Line state changes
        /// </summary>
        public event EventHandler<VxStudioLineStateChangedEventArgs> OnLineStateChanged;
        /// <summary>
        /// Event triggered every time a lines change is received
        /// </summary>
        public event EventHandler OnStudioLinesChanged;
        /// <summary>
        /// Event triggered every time any studio line state changes
        /// </summary>
        public event EventHandler<VxStudioLineEventEventArgs> StudioLineEvent;
        /// <summary>
        /// Event triggered when a phone number changes
        /// </summary>
        public event EventHandler<VxStudioLinePhoneNumberChangedEventArgs> OnLinePhoneNumberChanged;
        /// <summary>
        /// Event triggered every time the Studio Status changes to Busy or Not Busy
        /// </summary>
        public event EventHandler OnBusyAllChanged;
        #endregion

        #region Constructor
        public VxStudio(IPAddress address, string userName, string password, int studioID, string description, TimeSpan waitForResponseTimeout)
            : base(address, userName, password) {
            // An empty description is rejected just like null, both with ArgumentNullException.
            if (string.IsNullOrEmpty(description))
                throw new ArgumentNullException("description", "a description can't be null, it's going to be used on the UI");
            this.studioID = studioID;
            this.description = description;
            // The timeout has a floor of 0.5 ms, so zero or negative values become 0.5 ms, while 2
            // seconds stays 2 seconds.
            SendTimeout = waitForResponseTimeout > TimeSpan.FromMilliseconds(.5) ? waitForResponseTimeout : TimeSpan.FromMilliseconds(.5);
            OnConnectionStateChanged += new EventHandler(VxStudio_OnConnectionStateChanged);
        }

        void VxStudio_OnConnectionStateChanged(object sender, EventArgs e) {
            // Clearing StudioSet on a drop lets SelectStudio send again after the next connect.
            if (!IsConnected)
                StudioSet = false;
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// Gets a value indicating if the studio was initially selected
        /// </summary>
        public bool StudioSet { get; set; }

        /// <summary>
        /// get a list of audo lines
        /// </summary>
        public List<string> LineList { get { return lineList; } }

        /// <summary>
        /// Gets the flag to tell the thread that it should perform ping
        /// </summary>
        public override bool PerformAutoPing {
            // The studio connection always asks the base to keep pinging.
            get {
                return true;
            }
        }

        /// <summary>
        /// Gets or sets the The start number of lines on the VXStudio
        /// </summary>
        public int ServerLineStart { get; set; }
        #endregion

        #region Layer 1 Properties

        /// <summary>
        /// Property that holds the comment of the Studio Line
        /// </summary>
        public string Comment { get { return comment; } }

        /// <summary>
        /// Gets a value indicating whether the studio is busy, read-only, use SetStudioIsBusy method to change this value
        /// </summary>
        public bool IsBusy { get { return isBusy; } }

        /// <summary>
        /// Gets a list of lines of the current studio
        /// </summary>
        public List<string> ShowLines { get { return lineList; } }

        /// <summary>
        /// Gets the number of hybrids of the current studio that are fixed, i.e., they are of the type Analog
        /// </summary>
        /// <example>
        /// A value of 3 says that this studio only has 3 analog lines in its configuration
        /// </example>
        public int NumberOfFixedHybrids { get { return numberOfFixedHybrids; } }

        /// <summary>
        /// Gets the number of Hybrids of the current studio
        /// </summary>
        public int NumberOfHybrids { get { return numberOfHybrids; } }

        /// <summary>
        /// Gets the number of lines of the current studio
        /// </summary>
        public int NumberOfLines { get { return numberOfLines; } }

        /// <summary>
        /// Gets the name of the current studio
        /// </summary>
        public string CurrentStudioName { get { return currentStudioName; } }

        /// <summary>
        /// Gets the show_name of the current show
        /// </summary>
        public string CurrentShowName { get { return currentShowName; } }

        /// <summary>
        /// Gets the id of the current show
        /// </summary>
        public int CurrentShowID { get { return currentShowID; } }

        /// <summary>
        /// Gets the id of the previous show
        /// </summary>
        public int PreviousShowID { get { return previousShowID; } }

        /// <summary>
        /// Gets the id of the Studio
        /// </summary>
        public int StudioID { get { return studioID; } }

        /// <summary>
        /// Gets the current description for the Studio
        /// </summary>
        public string Description {
            get { return description; }
            set { description = value; }
        }
        #endregion

        #region Public Methods
        /// <summary>
        /// On success the studio is selected right away. On failure the disconnected state is
        /// raised here so subscribers learn of the failed attempt.
        /// </summary>
        public override bool Connect() {
            bool isConnected = base.Connect();
            if (isConnected)
                SelectStudio(studioID);
            else
                base.RaiseConnectionStateChanged(isConnected);
            return isConnected;
        }
        #endregion

        #region Base Class and Interface Implmentation

        /// <summary>
        /// Safely raises the OnLineStateChanged event
        /// </summary>
        /// <param name="eventArguments">the event data to send</param>
        public void RaiseOnLineStateChanged(VxStudioLineStateChangedEventArgs eventArguments) {
            OnLineStateChanged?.Invoke(this, eventArguments);
        }

        /// <summary>
        /// Safely raises the OnLinePhoneNumberChanged Event
        /// </summary>
        public void RaiseOnLinePhoneNumberChanged(int lineNumber, string direction, string phoneNumber, string callerID) {
            OnLinePhoneNumberChanged?.Invoke(this, new VxStudioLinePhoneNumberChangedEventArgs(lineNumber, direction, phoneNumber, callerID));
        }

        /// <summary>
        /// Hangs up a line on the studio
        /// </summary>
        /// <param name="lineNumber">line to hangup</param>
        public void DropLine(int lineNumber) {
            SendMessage(string.Format("drop studio.line#{0}", lineNumber), string.Format("event studio.line#{0}", lineNumber), string.Format("ack studio.line#{0}", lineNumber));
        }

        /// <summary>
        /// Brings a line to the foreground and disconnects the caller if the line entry has the disconnect_mode parameter set to either auto or nofade_on_air
        /// </summary>
        /// <param name="lineNumber"></param>
        public void SeizeLine(int lineNumber) {
            SendMessage(string.Format("seize studio.line#{0}", lineNumber), string.Format("event studio.line#{0}", lineNumber), string.Format("ack studio.line#{0}", lineNumber));
        }

        /// <summary>
        /// Hangs up a line on the studio based of the hybrid value
        /// </summary>
        /// <param name="hybrid">hybrid to Drop</param>
        public void DropLineOnHybrid(int hybrid) {
            SendMessage(string.Format("drop studio hybrid = {0}", hybrid), string.Format("event studio.line#{0}", hybrid), string.Format("ack studio.line#{0}", hybrid));
        }

        /// <summary>
        /// Sends a line to another number
        /// </summary>
        /// <param name="lineNumber">line to transfer</param>
        /// <param name="target">destination</param>
        public void TransferLine(int lineNumber, string target) {
            SendMessage(string.Format("xfer studio.line#{0} number=\"{1}\"", lineNumber, target), string.Format("event studio.line#{0}", lineNumber), string.Format("ack studio.line#{0}", lineNumber));
        }

        /// <summary>
        /// Define a Line to hold another line,the logic is line is ready or not
        /// </summary>
        /// <param name="lineNumber"></param>
        public void HoldLine(int lineNumber, bool ready) {
            // ready is sent as TRUE or FALSE in upper case, for the same reason as the busy state.
            SendMessage(string.Format("hold studio.line#{0} ready={1}", lineNumber, ready.ToString().ToUpperInvariant()), string.Format("event studio.line#{0}", lineNumber), string.Format("ack studio.line#{0}", lineNumber));
        }

        /// <summary>
        /// Takes a line on the studio: Puts the phone off hook, so that the line is connected to the resource determined by the handset field
        /// </summary>
        /// <param name="lineNumber">line to take</param>
        /// <param name="handsetIP">if handset == true, then we enter the IP address of the remote phone system that can answer the phone call with a taken state</param>
        public void TakeLine(int lineNumber, string handsetIP) {
            // The handset overload always sends handset=TRUE together with the given IP. The
            // hybrid overload sends only the hybrid.
            SendMessage(string.Format("take studio.line#{0} handset=TRUE, ip=\"{1}\"", lineNumber, handsetIP), string.Format("event studio.line#{0}", lineNumber), string.Format("ack studio.line#{0}", lineNumber));
        }

        /// <summary>
        /// Takes a line on the studio: Puts the phone off hook, so that the line is connected to the resource determined by the hybrid field
        /// </summary>
        /// <param name="lineNumber">line to take</param>
        /// <param name="hybrid">if hybrid != 0, then hybrid specifies the resource that should be used to answer the phone call with a taken state</param>
        public void TakeLine(int lineNumber, int hybrid) {
            SendMessage(string.Format("take studio.line#{0} hybrid={1}", lineNumber, hybrid), string.Format("event studio.line#{0}", lineNumber), string.Format("ack studio.line#{0}", lineNumber));
        }

        /// <summary>
        /// Be free to take next available line
        /// </summary>
        public void TakeNext() {
            // Takes no line number. The studio picks the line, so the reply expected is a
            // studio-level event.
            SendMessage(string.Format("take studio.line"), "event studio next", "ack studio");
        }

        /// <summary>
        /// Block a line on the studio to take phone calls: When a line is blocked it does not react to external triggers such as ringing or shot hookswitch
        /// </summary>
        /// <param name="lineNumber">line to block</param>
        public void BlockLine(int lineNumber) {
            // Sent with empty reply prefixes. The blocked state comes back later as a "blocked="
            // notice.
            SendMessage(string.Format("block studio.line#{0}", lineNumber), string.Empty, string.Empty);
        }

        /// <summary>
        /// Unblock a line on the studio to take phone calls: When a line is unblocked it reacts to external triggers again
        /// </summary>
        /// <param name="lineNumber">line to unblock</param>
        public void UnblockLine(int lineNumber) {
            SendMessage(string.Format("unblock studio.line#{0}", lineNumber), string.Empty, string.Empty);
        }

        /// <summary>
        /// Receives a number of a blocked line to be used in the next request to take a line
        /// </summary>
        /// <param name="position"></param>
        public void SetNextLine(int position) {
            // This waits for a studio-level event and ack, not a line-specific one, because it
            // changes which line the studio takes next.
            SendMessage(string.Format("raise studio.line#{0}", position), "event studio next", "ack studio");
        }

        /// <summary>
        /// Dialing-out on the studio - Calls a phoneNumber and connects it to the line given the IP Address of the Handset that will handle->answer the call
        /// </summary>
        /// <param name="lineNumber">line to dial-out</param>
        /// <param name="number">number to dial</param>
        /// <param name="handsetIP">IP Address of the Handset that will handle->answer the Call</param>
        public void CallLine(int lineNumber, string number, string handsetIP) {
            try {
                SendMessage(string.Format("call studio.line#{0} number=\"{1}\", handset=TRUE, ip=\"{2}\"", lineNumber, number, handsetIP), string.Format("event studio.line#{0}", lineNumber), "ack studio.line");
            } catch (VxResponseException ex) {
                ProcessDialingException(ex);
                throw;
            }
        }

        /// <summary>
        /// Dialing-out on the studio - Calls a phoneNumber and connects it to the line given a hybrid
        /// </summary>
        /// <param name="lineNumber">line to dial-out</param>
        /// <param name="number">number to dial</param>
        /// <param name="hybrid">Under specifications of this method this && does the same as the handset IP Address</param>
        public void CallLine(int lineNumber, string number, int hybrid) {
            try {
                SendMessage(string.Format("call studio.line#{0} number=\"{1}\", hybrid={2}", lineNumber, number, hybrid),
                            string.Format("event studio.line#{0}", lineNumber), "ack studio.line");
            } catch (VxResponseException ex) {
                ProcessDialingException(ex);
                throw;
            }
        }

        private void ProcessDialingException(VxResponseException exception) {
            throw new Exception("Dial failed", exception);
        }

        /// <summary>
        /// Lock a Line so that it is not controlled by auto-hunting mode of a Resource
        /// </summary>
        /// <param name="lineNumber"></param>
        public void LockLine(int lineNumber, bool isLocked) {
            // The same reply is expected for locking and unlocking, and no failure prefix is
            // given.
            SendMessage(isLocked
                    ? string.Format("lock studio.line#{0}", lineNumber)
                    : string.Format("unlock studio.line#{0}", lineNumber),
                    string.Format("event studio.line#{0}", lineNumber),string.Empty);
        }

        /// <summary>
        /// Sends a character tone for a line
        /// </summary>
        /// <param name="lineNumber">Line on which to send DTMF keys</param>
        /// <param name="key">A single key to be sent via DTMF values can be 1-9,0,#,*</param>
        public void SendDTMF(int lineNumber, char key) {
            // The key is inserted as given without checking, and the command ends with a space
            // after the quoted key.
            SendMessage(string.Format("dtmf studio.line#{0} keys=\"{1}\" ", lineNumber, key), string.Empty, string.Empty);
        }

        /// <summary>
        /// Set Studio as Busy or Not Busy
        /// </summary>
        /// <param name="isBusy">flag to set studio as busy or not</param>
        public void SetStudioIsBusy(bool isBusy) {
            // This compares only against the last busy_all value received. isBusy is not changed
            // here, so calls repeated before the event arrives each send again.
            if (this.isBusy != isBusy) {
                // bool.ToString gives "True" or "False", and upper-casing turns it into the TRUE
                // or FALSE form used in the commands.
                SendMessage(string.Format("busy_all studio state={0}", isBusy.ToString().ToUpperInvariant(), studioID),
                    "event studio ", "ack studio ");
            }
        }

        /// <summary>
        /// Set the comment for a given line on the studio, P.e. Empty, Saved, To Air, On Air, Screened, etc
        /// </summary>
        /// <param name="lineNumber">line which comment to set</param>
        /// <param name="comment">commment value</param>
        public void SetLineComment(int lineNumber, string comment) {
            //Sanitize String
            if (string.IsNullOrEmpty(comment))
                comment = string.Empty;
            // The value is wrapped in double quotes in the command, so its own double quotes
            // become single quotes to keep the parameter intact. Null is sent as an empty comment.
            comment = comment.Replace('"', '\'');
            SendMessage(string.Format("set studio.line#{0} comment = \"{1}\"", lineNumber, comment),
                string.Format("event studio.line#{0}", lineNumber), "ack studio.line");
        }

        /// <summary>
        /// Sets the callerId of a given line on the studio
        /// </summary>
        /// <param name="lineNumber">line which comment to set</param>
        /// <param name="callerId">callerId value--Could be some text or the caller's phone number</param>
        public void SetLineCallerId(int lineNumber, string callerId) {
            //Sanitize String
            if (string.IsNullOrEmpty(callerId))
                callerId = string.Empty;
            // Double quotes become single quotes because the caller ID is sent inside a quoted
            // parameter.
            callerId = callerId.Replace('"', '\'');
            SendMessage(string.Format("set studio.line#{0} caller_id = \"{1}\"", lineNumber, callerId),
                string.Format("event studio.line#{0}", lineNumber), "ack studio.line");
        }

        #endregion

        #region Overridden Methods
        public override string ToString() {
            return string.Format("VxTcpClient {0} (Studio {1} - {2})", Address, studioID, description);
        }

        public override void RaiseOnDataReceived(string data) {
            //see if it's a block command and process that separately, then exit the method
            if (data.Contains("blocked=")) {
                int lineStart = data.IndexOf(' ', 18);
                int lineID = int.Parse(data.Substring(18, lineStart - 18));
                Dictionary<string, string> list = GetParameters(data.Substring(lineStart + 1));
                bool islocked = list.ContainsKey("blocked") && list["blocked"].Trim().ToUpper() == "TRUE";
                // Adding or overwriting keeps one entry per line, so repeated notices for the same
                // line just update its flag.
                if (!lineBlocks.ContainsKey(lineID))
                    lineBlocks.Add(lineID, islocked);
                else
                    lineBlocks[lineID] = islocked;
                // Returning here means block notices never reach base.RaiseOnDataReceived, unlike
                // every other message.
                return;
            }
            if (data.StartsWith("event studio ")) {
                string vxReply = data.Substring(13);
                Dictionary<string, string> list = GetParameters(vxReply);
                // The current show moves to previous on every studio event, even one without
                // show_id. After such an event PreviousShowID equals CurrentShowID.
                previousShowID = currentShowID;
                currentStudioName = GetParameter(list, "name", currentStudioName);
                currentShowID = GetParameter(list, "show_id", currentShowID);
                currentShowName = GetParameter(list, "show_name", currentShowName);
                numberOfLines = GetParameter(list, "num_lines", numberOfLines);
                numberOfHybrids = GetParameter(list, "num_hybrids", numberOfHybrids);
                numberOfFixedHybrids = GetParameter(list, "num_hyb_fixed", numberOfFixedHybrids);
                string ownerIP = GetParameter(list, "owner_ip", string.Empty);
                if (list.ContainsKey("line_list")) {
                    // The list is replaced rather than updated, so a list obtained earlier from
                    // LineList or ShowLines keeps the old entries.
                    lineList = SplitList(GetParameter(list, "line_list", string.Empty));
                    OnStudioLinesChanged?.Invoke(this, EventArgs.Empty);
                    //Raise the new Event LineStateChangedList when there are subscriptions
                    if (StudioLineEvent != null) {
                        try {
                            //create the argument list
                            List<VxStudioLineStateChangedEventArgs> argumentList = new List<VxStudioLineStateChangedEventArgs>();
                            int lineIndex = 0;
                            foreach (string lineEntry in lineList) {
                                lineIndex++;
                                string[] items = lineEntry.Split(',');
                                // Entries are used only if they have at least nine fields, because
                                // fields 0, 1, 4, 5 and 8 are read: line state, call state, phone
                                // number, hybrid and direction.
                                if (items.Length >= 9) {
                                    //extract the data
                                    VxStudioLineStateChangedEventArgs stateChangeData = new VxStudioLineStateChangedEventArgs(lineIndex, //we must maintain indexes for backwards compatibility reasons
                                        (VxStudioLineStateChangedEventArgs.VxLineState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxLineState), items[0]), //Line-State
                                        (VxStudioLineStateChangedEventArgs.VxCallState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxCallState), items[1]), //Call-State
                                        Convert.ToInt32(items[5]), //hybrid
                                        items[4], //phone-number
                                        items[8], //Direction
                                        0, //reason port is not specified in the string
                                        0, false, //Reason Code and Busy are not specified in the string
                                        ownerIP, ""); //callerId is not specified in the string
                                    argumentList.Add(stateChangeData);
                                }
                            }
                            //fire the event with the argument list
                            StudioLineEvent(this, new VxStudioLineEventEventArgs(argumentList));
                        }
                        catch (Exception except) {
                            Log.WriteError("Error when processing StudioLineEvent - " + except);
                        }
                    }
                }
                if (list.ContainsKey("busy_all")) {
                    // This compares against "TRUE" exactly, without the trimming and upper-casing
                    // used for blocked and busy, so any other spelling or casing counts as not
                    // busy.
                    isBusy = list["busy_all"] == "TRUE";
                    OnBusyAllChanged?.Invoke(this, EventArgs.Empty);
                }
            } else if (data.StartsWith("event studio.line#")) {
                int lineStart = data.IndexOf(' ', 18);
                int lineID = int.Parse(data.Substring(18, lineStart - 18));
                Dictionary<string, string> list = GetParameters(data.Substring(lineStart + 1));
                string phoneNumber = GetRemotePhoneNumber(list);
                string direction = list.ContainsKey("direction") ? list["direction"] : null;
                string callerId = list.ContainsKey("caller_id") ? list["caller_id"] : string.Empty;
                if (list.ContainsKey("state")) {
                    // rport, hybrid and cause default to 0 when absent, but int.Parse throws if
                    // one is present and not a whole number.
                    int rPort = list.ContainsKey("rport") ? int.Parse(list["rport"]) : 0;
                    int hybrid = list.ContainsKey("hybrid") ? int.Parse(list["hybrid"]) : 0;
                    int causeCode = list.ContainsKey("cause") ? int.Parse(list["cause"]) : 0;
                    string state = list["state"];
                    // A line event that carries state must also carry callstate, or this lookup
                    // throws KeyNotFoundException.
                    string callState = list["callstate"];
                    // An explicit busy parameter wins. Without one, the line counts as busy only
                    // when its state parses to BUSY.
                    bool isBusy = list.ContainsKey("busy") ? list["busy"].Trim().ToUpper() == "TRUE" :
                            (VxStudioLineStateChangedEventArgs.VxLineState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxLineState), state) == VxStudioLineStateChangedEventArgs.VxLineState.BUSY;
                    string ownerIP = list.ContainsKey("owner_ip") ? list["owner_ip"] : "";
                    bool lineIsBlocked = lineBlocks.ContainsKey(lineID) && lineBlocks[lineID];
                    // A line recorded as blocked is always reported as not busy, whatever the busy
                    // flag says.
                    RaiseOnLineStateChanged(new VxStudioLineStateChangedEventArgs(lineID,
                            (VxStudioLineStateChangedEventArgs.VxLineState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxLineState), state),
                            (VxStudioLineStateChangedEventArgs.VxCallState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxCallState), callState),
                            hybrid, phoneNumber, direction, rPort, causeCode, lineIsBlocked ? false : isBusy, ownerIP, callerId));
                } else if (!string.IsNullOrEmpty(phoneNumber)) {
                    //this section handles the hx6 sending out little snippets of data, we need to not only push that into the studio
                    //but also into the event.
                    Log.WriteVerbose(
                        "Raising new OnLinePhoneNumberChanged for hx6 analog lines. Data command is: " + data);
                    RaiseOnLinePhoneNumberChanged(lineID, direction, phoneNumber, callerId);
                }
                if (list.ContainsKey("comment")) {
                    // Comment is shared by the whole studio, so it holds the last comment received
                    // for any line, not one per line.
                    comment = list["comment"];
                    OnCommentChanged?.Invoke(this, new VxStudioLineCommentChangedEventArgs(lineID, comment));
                }
            }
            // Every message except block notices goes on to the base handlers after the
            // studio-level processing.
            base.RaiseOnDataReceived(data);
        }

        private string GetRemotePhoneNumber(Dictionary<string, string> parameterList) {
            string remotePhoneNumber = parameterList.ContainsKey("remote") ? parameterList["remote"] : "";

            // The address is reduced only when ServerCapsContainsI is set and it has both an '@'
            // and a ':'. "sip:5551234@host" becomes "sip:5551234" after the first split and
            // "5551234" after the second.
            if (ServerCapsContainsI && !string.IsNullOrEmpty(remotePhoneNumber)
                    && remotePhoneNumber.Contains("@") && remotePhoneNumber.Contains(":")) {
                //keep the part before the remote address
                remotePhoneNumber = remotePhoneNumber.Split('@')[0];
                //keep the part after the first colon
                if (remotePhoneNumber.Contains(":"))
                    remotePhoneNumber = remotePhoneNumber.Split(':')[1];
            }
            return remotePhoneNumber;
        }

        protected override void RaiseConnectionStateChanged(bool isConnected) {
            // This runs before the base raises the event. Re-selection only sends if StudioSet was
            // cleared by the disconnect handler on the earlier drop.
            if (isConnected) //if we just connected, select the studio again.
                SelectStudio(studioID);
            base.RaiseConnectionStateChanged(isConnected);
        }
        #endregion

        #region Public Methods and Properties
        /// <summary>
        /// Gives a this Studio's hybrid list
        /// </summary>
        /// <returns>the lines of the studio</returns>
        public List<string> GetHybridList() {
            List<string> ret = new List<string>();
            string vxReply = SendMessageWaitResponse("get studio hybrid_list", "indi studio ", "ack studio ", SendTimeout);
            Dictionary<string, string> list = GetParameters(vxReply);
            // The indexer throws KeyNotFoundException if the reply has no hybrid_list.
            ret = SplitList(list["hybrid_list"]);
            return ret;
        }

        /// <summary>
        /// Retrieves the studio's Address Book
        /// </summary>
        /// <returns>A list of AddressBookEntries in the current studio's Address Book</returns>
        public List<AddressBookEntry> GetAddressBookList() {
            List<AddressBookEntry> addressBook = new List<AddressBookEntry>();
            // Without a selected studio nothing is sent and an empty list is returned.
            if (StudioSet) {
                //Get the address book
                string vxReply = SendMessageWaitResponse("get studio.book list", "indi studio.book range=[1,", "ack studio ", SendTimeout);
                //Parse the entries and add them to our list
                if (vxReply.Contains("list=")) {
                    string remaining = vxReply.Substring(vxReply.IndexOf("list=[") + "list=[".Length);
                    List<string> entries = SplitList(remaining);
                    foreach (string entry in entries) {
                        // Each entry holds an id, a name and a number separated by commas, and the
                        // quotes around name and number are removed.
                        string[] values = entry.Split(','); //convert them to usable values
                        AddressBookEntry returnedEntry = new AddressBookEntry(Convert.ToInt32(values[0]), values[1].Replace("\"", string.Empty), values[2].Replace("\"", string.Empty));
                        addressBook.Add(returnedEntry); //add to the list of returned entries

                        //Retrieve and Set the type of the Address book entry
                        string vxTypeReply = SendMessageWaitResponse(string.Format("get studio.book#{0} type", returnedEntry.Id.ToString()),
                                string.Format("indi studio.book#{0} type=", returnedEntry.Id.ToString()), "ack studio ", SendTimeout);
                        returnedEntry.Level = (AddressBookEntryType)Enum.Parse(typeof(AddressBookEntryType), vxTypeReply, true);
                    }
                }
            }
            return addressBook;
        }

        /// <summary>
        /// Adds an entry to the studio's address Book
        /// </summary>
        /// <param name="newEntry"></param>
        /// <exception cref="VxResponseException">Thrown when the Vx responds with an <i>fail</i> message</exception>
        /// <exception cref="TimeoutException">Thrown when no response is received and a timeout exception is in effect</exception>
        public void AddAddressBookEntry(AddressBookEntry newEntry) {
            // Ignored without a selected studio. Name and number are sanitized because they go
            // inside quoted parameters.
            if (StudioSet)
                SendMessageInternal(string.Format("add studio.book type={0}, name=\"{1}\", number=\"{2}\"", ((AddressBookEntryType)newEntry.Level).ToString().ToUpper(), SanitizeValue(newEntry.Name), SanitizeValue(newEntry.Number)), string.Empty, string.Empty);
        }

        /// <summary>
        /// Updates an entry in the studio's address Book
        /// </summary>
        /// <param name="updateEntry"></param>
        /// <exception cref="VxResponseException">Thrown when the Vx responds with an <i>fail</i> message</exception>
        /// <exception cref="TimeoutException">Thrown when no response is received and a timeout exception is in effect</exception>
        public void UpdateAddressBookEntry(AddressBookEntry updateEntry) {
            // Ignored without a selected studio. The entry is addressed by its Id, and type, name
            // and number are all sent again.
            if (StudioSet)
                SendMessageInternal(string.Format("set studio.book#{0} type={1}, name=\"{2}\", number=\"{3}\"", updateEntry.Id, ((AddressBookEntryType)updateEntry.Level).ToString().ToUpper(), SanitizeValue(updateEntry.Name), SanitizeValue(updateEntry.Number)), string.Empty, string.Empty);
        }

        /// <summary>
        /// Deletes an entry from the Address Book
        /// </summary>
        /// <param name="id">id of the Entry to Delete</param>
        /// <exception cref="VxResponseException">Thrown when the Vx responds with an <i>fail</i> message</exception>
        /// <exception cref="TimeoutException">Thrown when no response is received and a timeout exception is in effect</exception>
        public void DeleteAddressBookEntry(int id) {
            // Ignored without a selected studio.
            if (StudioSet)
                SendMessageInternal(string.Format("del studio.book#{0}", id.ToString()), string.Empty, string.Empty);
        }

        #endregion

        #region Studio specific Messages

        public void SendChatMessage(string username, string message) {
            // Both values are quoted in the command, so both are sanitized.
            string command = string.Format("im studio message =\"{0}\", from=\"{1}\"", SanitizeValue(message), SanitizeValue(username));
            SendMessage(command, string.Empty, string.Empty);
        }
        #endregion

        #region Private Methods

        //This method is for internal use, so we allow fire/forget scenarios
        private void SendMessageInternal(string message, string successPrefix = "", string failurePrefix = "") {
            // A nonzero SendTimeout waits for the reply, so fail messages and timeouts reach the
            // caller. A zero timeout sends without waiting.
            if (this.SendTimeout != TimeSpan.Zero)
                //Wait for response
                SendMessageWaitResponse(message, successPrefix, failurePrefix, SendTimeout);
            else
                SendMessage(message, string.Empty, string.Empty);
        }

        //Replaces double quotes so that a value can't break out of its quoted command parameter
        private static string SanitizeValue(string value) {
            // Null and empty both give an empty string. Otherwise only double quotes change, into
            // single quotes.
            return string.IsNullOrEmpty(value) ? string.Empty : value.Replace('"', '\'');
        }
        #endregion

        #region Implicit Select Studio Call

        /// <summary>
        /// Informs the VX that we want to select a studio
        /// </summary>
        /// <param name="ID">Studio ID that we want to select</param>
        public void SelectStudio(int ID) {
            // The StudioSet guard makes repeated calls from Connect and from reconnection send
            // only one selection per connection.
            if (!StudioSet) {
                // The 3-second wait is fixed and does not follow SendTimeout. StudioSet is set
                // only after the wait returns, so if it throws the flag stays false and the next
                // connect retries the selection.
                SendMessageWaitResponse(string.Format("select studio id = {0}", ID), "event studio", "ack studio", TimeSpan.FromSeconds((double)3));
                StudioSet = true;
            }
        }
        #endregion

        #region Select Show Call
        /// <summary>
        /// Informs the VX switcher to select a Show to be used on this studio
        /// </summary>
        /// <param name="ID">Show ID that we want to set</param>
        public void SetShow(int ID) {
            SendMessage(string.Format("select_show studio id = {0}", ID), string.Empty, string.Empty);
        }
        #endregion

        /// <summary>
        /// Get the List with the lines on the show
        /// </summary>
        /// <returns></returns>
        public List<string> GetShowLines() {
            List<string> ret = new List<string>();
            string vxReply = SendMessageWaitResponse("get studio line_list", "indi studio ", "ack studio ", SendTimeout);
            Dictionary<string, string> list = GetParameters(vxReply);
            // The indexer throws KeyNotFoundException if the reply has no line_list.
            ret = SplitList(list["line_list"]);
            return ret;
        }

        /// <summary>
        /// Get the list of shows in a given VXStudio instance
        /// </summary>
        public Dictionary<int, string> GetShows() {
            Dictionary<int, string> ret = new Dictionary<int, string>();
            string vxReply = SendMessageWaitResponse("get studio show_list", "indi studio ", "ack studio ", SendTimeout);
            Dictionary<string, string> list = GetParameters(vxReply);
            // The indexer throws KeyNotFoundException if the reply has no show_list.
            List<string> entries = SplitList(list["show_list"]);
            foreach (string entryString in entries) {
                // Each show entry is itself a list, id first and name second. Dictionary.Add
                // throws if the same id appears twice.
                List<string> entry = SplitList(entryString);
                ret.Add(int.Parse(entry[0].Trim()), entry[1].Trim());
            }
            return ret;
        }

        #region Operators

        /// <summary>
        /// == Operator implementation
        /// </summary>
        /// <param name="studio1"></param>
        /// <param name="studio2"></param>
        /// <returns>true if both VxStudios have the same Studio ID & IP Address, or if they are the same object</returns>
        public static bool operator ==(VxStudio studio1, VxStudio studio2) {
            // This covers the same instance and also both operands being null.
            if (ReferenceEquals(studio1, studio2))
                return true;
            // The casts to object keep these null checks from calling this operator again.
            if ((object)studio1 == null || (object)studio2 == null)
                return false;
            return studio1.StudioID == studio2.StudioID && object.Equals(studio1.Address, studio2.Address);
        }

        /// <summary>
        /// != Operator implementation
        /// </summary>
        /// <param name="studio1"></param>
        /// <param name="studio2"></param>
        /// <returns>True if the VxStudios differ in Studio ID or IP Address</returns>
        public static bool operator !=(VxStudio studio1, VxStudio studio2) {
            return !(studio1 == studio2);
        }

        //Overrides Equals - See http://msdn.microsoft.com/en-us/library/y1e52clc(VS.71).aspx
        public override bool Equals(object obj) {
            VxStudio temp = obj as VxStudio;
            // Casting to object avoids a recursive call into the == operator.
            if ((object)temp == null)
                return false;
            return temp == this;
        }

        //Overrides Hashcode implmentation - See http://msdn.microsoft.com/en-us/library/y1e52clc(VS.71).aspx
        public override int GetHashCode() {
            //studioID -- This immutable field is ideal for hash code implmentations
            return studioID;
        }
        #endregion
    }
}
