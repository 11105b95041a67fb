/*
 * Connects to a Brabevex or VX unit and turns its studio callbacks into the public events below.
 * The constructor starts a single background task that drains an event queue, then opens the
 * VxSystem connection and reads the server type, firmware and MAC address. On non-Vx types it also
 * checks the VOIP packet size over telnet. ChangeActiveStudio must run before any method that uses
 * VxStudio; it subscribes handlers that mostly wrap each change in an EventQueueItem and enqueue
 * it, so subscribers receive those events on the queue task in arrival order. UpdateVoiceDevice
 * switches between a USB headset and a TCP listener on port 20518 for a vset, and Dispose stops
 * the listener, the queue loop and both connections.
 */
using PrideVex.Network;
using VelroTo.Common;
using VelroTo.VX;
using Core.Model;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace Core.Brabevex
{
	public class BrabevexSystem : IDisposable
	{
		public VxSystem VxSystem;
		public ConnectionInfo ConnectionDetails;
		public VxStudio VxStudio;
		private BrabevexModel _brabevexModel;
		public UsbHeadSet USBHeadSet;
		public VsetDevice VSet;
		private SettingsModel _settings;
		private TcpListener _vsetListener;
		private bool _isRunning;
		/// <summary>
		/// Set by EnqueueClientMessageCommand and by Dispose to wake ProcessClientMessageQueue,
		/// which otherwise waits up to 10 seconds between checks of the queue.
		/// </summary>
		private readonly AutoResetEvent _trigger;
		private Task _queueProcessorTask;
		private ConcurrentQueue<EventQueueItem> _incomingVxStudioEventQueue;

		/// <summary>
		/// Holds a snapshot of an event's delegate with the sender (EventData) and arguments to
		/// pass it. Delegates are immutable, so a handler added after an item is queued is not
		/// called for that item.
		/// </summary>
		private class EventQueueItem
		{
			public object Event { get; set; }
			public object EventArgs { get; set; }
			public object EventData { get; set; }

			public EventQueueItem(object aEvent, object eventData, object eventArgs)
			{
				Event = aEvent;
				EventData = eventData;
				EventArgs = eventArgs;
			}

			/// <summary>
			/// For plain EventHandler events, where the payload travels as the sender and the
			/// arguments are EventArgs.Empty.
			/// </summary>
			public EventQueueItem(object aEvent, object eventData)
			{
				Event = aEvent;
				EventData = eventData;
				EventArgs = System.EventArgs.Empty;
			}
		}

		public event EventHandler ShowChanged;
		public event EventHandler LineStateChanged;
		public event EventHandler OnAirNextChanged;
		public event EventHandler<VxStudioLineCommentChangedEventArgs> LineCommentChanged;
		public event EventHandler<ChatMessageArgs> NewChatMessage;
		public event EventHandler RefreshVoiceDevices;
		public event EventHandler<VxStudioLinePhoneNumberChangedEventArgs> AnaloguePhoneNumberChanged;
		public event EventHandler<ChatMessageArgs> BroadcastSignInEvent;

		public BrabevexSystemType SystemType { get; set; }

		public Version FirmwareVersion { get; set; }

		public string MacAddress { get; set; }

		public string SystemName { get; set; }

		/// <summary>
		/// The first OnStudioLinesChanged callback is swallowed; only later ones raise ShowChanged.
		/// </summary>
		private bool firstTime = true;
		/// <summary>
		/// The last comment this instance sent through SetLineComment; VxStudio_OnCommentChanged
		/// drops a notification equal to it.
		/// </summary>
		private VxStudioLineCommentChangedEventArgs _LastSentCommentChange = new VxStudioLineCommentChangedEventArgs(-1, "");

		public BrabevexSystem(BrabevexModel brabevexModel, ConnectionInfo _connectionInfo, SettingsModel settings)
		{
			_brabevexModel = brabevexModel;
			SystemType = BrabevexSystemType.Vx;
			ConnectionDetails = _connectionInfo;
			_settings = settings;
			_incomingVxStudioEventQueue = new ConcurrentQueue<EventQueueItem>();

			// The queue, trigger and _isRunning flag are all set before the task starts, because
			// the loop exits at once if _isRunning is still false.
			_trigger = new AutoResetEvent(false);
			_queueProcessorTask = new Task(ProcessClientMessageQueue);

			_isRunning = true;
			_queueProcessorTask.Start();

			// GetSystemDetails sends a request over this connection and waits up to 3 seconds for
			// the reply, so construction blocks until then.
			VxSystem = new VxSystem(ConnectionDetails.IPAddress, ConnectionDetails.User, ConnectionDetails.Pass);
			GetSystemDetails();
			// The packet size check runs only for HX6 and IQ6 types; plain Vx systems skip it.
			if (SystemType != BrabevexSystemType.Vx)
			{
				Log.General.WriteLine("Connected to non vx system, checking brabevex audio packet size.");
				SetBrabevexAudioPacketSize(ConnectionDetails.IPAddress.ToString());
			}
		}

		/// <summary>
		/// Logs in over telnet on port 24 and reads the VOIP packet size. If it is not 160, it
		/// sends a set command and parses that reply to check the new size. Every exception is
		/// caught and logged, so a failed check never stops construction.
		/// </summary>
		private void SetBrabevexAudioPacketSize(string IPAddress)
		{
			try
			{
				PrideVex.Network.TelnetClient telnetClient = new PrideVex.Network.TelnetClient(IPAddress, 24);
				string loginResponse = telnetClient.SendGetResponse("login Brabevex");
				if (loginResponse.StartsWith("Logged in with user rights."))
				{
					int? packetSize = GetBrabevexAudioPacketSize(telnetClient.SendGetResponse("voip pktsz"));
					if (packetSize == 160)
					{
						Log.General.WriteLine("Brabevex audio packet size is correctly set to 160");
					}
					else
					{
						if (GetBrabevexAudioPacketSize(telnetClient.SendGetResponse("voip  pktsz a0")) == 160)
						{
							Log.General.WriteLine("Brabevex audio packet size was {0} has now been correctly set to 160", packetSize ?? 0);
						}
						else
						{
							Log.General.WriteWarning("Brabevex audio packet size could not be set to 160, proxied vsets may have audio issues.");
						}
					}
				}
				else
				{
					Log.General.WriteWarning("Cannot check brabevex audio packet size as as login failed. Response {0}", loginResponse);
				}
			}
			catch (Exception ex)
			{
				Log.General.WriteError(string.Format("Cannot check brabevex audio packet size. Message {0}. Stack:{1}", ex.Message, ex.StackTrace));
			}
		}

		/// <summary>
		/// Example: "VOIP packet size is 160 bytes" drops the 19-character prefix, trims to "160
		/// bytes", then collects leading digits "160" and returns 160. It returns null if the
		/// prefix is missing or no digit follows it, because the empty string fails TryParse.
		/// </summary>
		private int? GetBrabevexAudioPacketSize(string response)
		{
			int? packetSize = null;
			if (response.StartsWith("VOIP packet size is"))
			{
				response = response.Substring(19).Trim();
				var size = "";
				foreach (var c in response.ToCharArray())
				{
					if (Char.IsDigit(c))
					{
						size += c;
					}
					else
						break;
				}
				int val = 0;
				if (int.TryParse(size, out val))
					packetSize = val;
			}
			else
			{
				Log.General.WriteWarning("Packet size response {0} not recongised. Skipping check on audio packet size.", response);
			}
			return packetSize;
		}

		/// <summary>
		/// A reply of server_id="Brabevex Hx6" becomes Brabevex Hx6 once the prefix and quotes are
		/// removed. Any name not listed falls back to Vx.
		/// </summary>
		private void GetSystemDetails()
		{
			BrabevexSystemType type = BrabevexSystemType.Vx;
			string response = VxSystem.SendMessageWaitResponse("get cc server_id", "indi cc", "ack cc", TimeSpan.FromSeconds(3));
			if (response.Contains("server_id="))
			{
				// If the reply has no "server_id=", the whole reply (quotes removed) is matched
				// against the names below.
				response = response.Substring(response.IndexOf("server_id=") + "server_id=".Length);
			}
			response = response.Replace("\"", "");
			switch (response)
			{
				case "VX Engine":
					type = BrabevexSystemType.Vx;
					break;
				case "Brabevex Hx6":
					type = BrabevexSystemType.HX6;
					break;
				case "Brabevex iQ6":
					type = BrabevexSystemType.IQ6;
					break;
				default:
					Log.General.WriteWarning("Unknown system type of {0}, default to Vx settings.", response);
					type = BrabevexSystemType.Vx;
					break;
			}
			SystemType = type;

			//Get firmware
			Version firmware;
			if (Version.TryParse(VxSystem.GetServerVersion(), out firmware))
			{
				FirmwareVersion = firmware;
				Log.General.WriteLine("System {0} firmware {1}", SystemType, FirmwareVersion);
			}
			else
			{
				// An unparsable version string leaves FirmwareVersion at 0.0 instead of null.
				FirmwareVersion = new Version();
				Log.General.WriteWarning("System {0} Unknown firmware", SystemType);
			}

			// The MAC is requested with '-' separators, which are then removed.
			MacAddress = VxSystem.GetMacAddress('-').Replace("-", "");
		}

		/// <summary>
		/// Disposes any previous studio before creating the new one. Handlers are attached before
		/// Connect, so callbacks raised during connection are caught. It returns Connect's result,
		/// and it logs and rethrows on failure.
		/// </summary>
		public bool ChangeActiveStudio(int studioID)
		{
			bool retValue = false;
			try
			{
				VxStudio?.Disconnect();
				VxStudio?.Dispose();

				Log.General.WriteLine("Selecting studio with id " + studioID);
				VxStudio = new VxStudio(ConnectionDetails.IPAddress, ConnectionDetails.User, ConnectionDetails.Pass, studioID, "desc", TimeSpan.FromSeconds(5));
				VxStudio.OnLineStateChanged += Studio_OnLineStateChanged;
				VxStudio.OnDataReceived += Studio_OnDataReceived;
				VxStudio.OnConnectionStateChanged += Studio_OnConnectionStateChanged;
				VxStudio.OnCommentChanged += VxStudio_OnCommentChanged;
				VxStudio.OnStudioLinesChanged += VxStudio_OnStudioLinesChanged;
				VxStudio.OnLinePhoneNumberChanged += VxStudio_OnLinePhoneNumberChanged;

				retValue = VxStudio.Connect();
			}
			catch (Exception ex)
			{
				Log.General.WriteError(string.Format("Cannot connect to Vx studio {0}. Error:{1}", studioID, ex.Message));
				throw ex;
			}

			return retValue;
		}
		private void VxStudio_OnLinePhoneNumberChanged(object sender, VxStudioLinePhoneNumberChangedEventArgs e)
		{
			EnqueueClientMessageCommand(new EventQueueItem(AnaloguePhoneNumberChanged, null, e));
		}

		/// <summary>
		/// VxStudio is set only by ChangeActiveStudio; calling this or the other studio methods
		/// before it throws NullReferenceException.
		/// </summary>
		public Dictionary<int, string> GetStudioShows()
		{
			return VxStudio.GetShows();
		}

		/// <summary>
		/// Reports failure as false instead of throwing.
		/// </summary>
		public bool ChangeShow(int showID)
		{
			try
			{
				Log.General.WriteLine("Selecting show with id " + showID);
				VxStudio.SetShow(showID);
				return true;
			}
			catch (Exception ex)
			{
				Log.General.WriteError(string.Format("Cannot set show to id {0} Error:{1}", showID, ex.Message));
				return false;
			}
		}

		/// <summary>
		/// Connected studio plus the headset setting plus a full licence selects a new USB headset
		/// and tears down any vset listener. Any other connected case starts the listener if none
		/// is running and drops the headset. A disconnected studio drops both. RefreshVoiceDevices
		/// is then raised synchronously, not through the queue.
		/// </summary>
		public void UpdateVoiceDevice(bool fullLicense)
		{
			if (VxStudio.IsConnected)
			{
				if (_settings.EnableUSBHeadset && fullLicense)
				{
					USBHeadSet = new UsbHeadSet(ConnectionDetails, VxStudio.StudioID, _settings.SoundCardIn, _settings.SoundCardOut, _settings.MyIPAddress, _brabevexModel);
					USBHeadSet.IsAvailableChanged += USBHeadSet_IsAvailableChanged;
					Log.General.WriteLine("USB Headset is now available.");
					if (_vsetListener != null)
					{
						_vsetListener.Stop();
						// Cancelling the token makes the pending accept callback, which Stop
						// triggers, skip EndAcceptTcpClient.
						_vsetListenerToken?.Cancel();

						_vsetListener = null;
						if (VSet != null)
						{
							VSet.Dispose();
							VSet = null;
						}
					}
				}
				else
				{
					try
					{
						if (_vsetListener == null)
						{
							Log.General.WriteLine("Listening for vsets on port 20518");
							_vsetListener = new TcpListener(IPAddress.Any, 20518);
							_vsetListener.Start();
							_vsetListenerToken = new CancellationTokenSource();
							// The token is passed as AsyncState so AcceptTcpClient can tell
							// whether this particular listen was cancelled.
							_vsetListener.BeginAcceptTcpClient(new AsyncCallback(AcceptTcpClient), _vsetListenerToken.Token);
						}
					}
					catch (Exception ex)
					{
						Log.General.WriteError("Cannot listen for vsets on port 20518. Error: {0}", ex.ToString());
						_vsetListener = null;
						VSet?.Dispose();
						VSet = null;
					}

					if (USBHeadSet != null)
					{
						USBHeadSet.Dispose();
						USBHeadSet = null;
					}
				}
			}
			else
			{
				if (USBHeadSet != null)
				{
					USBHeadSet.Dispose();
					USBHeadSet = null;
				}

				if (_vsetListener != null)
				{
					_vsetListener.Stop();
					_vsetListenerToken?.Cancel();

						_vsetListener = null;
					if (VSet != null)
					{
						VSet.Dispose();
						VSet = null;
					}
				}
			}

			RaiseEvent(RefreshVoiceDevices);
		}

		/// <summary>
		/// Runs on a thread-pool thread for each incoming connection. A new vset replaces the
		/// current one only when the current one is missing or not available; otherwise the
		/// connection is logged and ignored. Each pass re-arms the accept with a fresh token, so
		/// UpdateVoiceDevice always cancels the newest one.
		/// </summary>
		private void AcceptTcpClient(IAsyncResult result)
		{
			try
			{
				if (!((CancellationToken)result.AsyncState).IsCancellationRequested)
				{
					var client = _vsetListener.EndAcceptTcpClient(result);
					Log.General.WriteLine("Vset has connection detected from " + client.Client.RemoteEndPoint.ToString());
					if (!VsetAvailable())
					{
						if (VSet != null)
						{
							VSet.Dispose();
						}
						VSet = new VsetDevice(ConnectionDetails, VxStudio.StudioID, client, _brabevexModel);
						VSet.IsAvailableChanged += VSet_IsAvailableChanged;
						RaiseEvent(RefreshVoiceDevices);
					}
					else
					{
						Log.General.WriteWarning("Ignoring vset on {0} as am already connected to vset on {1} ", client.Client.RemoteEndPoint.ToString(), VSet.ReceiveAudioIP.ToString());
					}

					_vsetListenerToken = new CancellationTokenSource();
					_vsetListener.BeginAcceptTcpClient(new AsyncCallback(AcceptTcpClient), _vsetListenerToken.Token);
				}
			}
			catch (Exception ex)
			{
				Log.General.WriteError("Error accepting client. Error: {0}", ex.ToString());
			}
		}

		private bool VsetAvailable()
		{
			bool available = false;
			if (VSet != null)
			{
				available = VSet.IsAvailable;
			}
			return available;
		}

		/// <summary>
		/// A null sender means the vset has gone, so VSet is cleared and the next incoming
		/// connection will be accepted.
		/// </summary>
		private void VSet_IsAvailableChanged(object sender, EventArgs e)
		{
			if (sender == null)
			{
				Log.General.WriteLine("Associated Vset is no longer available");
				VSet = null;
			}
			else if(sender is VsetDevice)
			{
				Log.General.WriteLine("Vset {0} is now available", ((VsetDevice)sender).ReceiveAudioIP.ToString());
			}
			RaiseEvent(RefreshVoiceDevices);
		}

		/// <summary>
		/// Unlike the vset handler, USBHeadSet is kept when the headset goes away; only the device
		/// list is refreshed.
		/// </summary>
		private void USBHeadSet_IsAvailableChanged(object sender, EventArgs e)
		{
			if (sender == null)
			{
				Log.General.WriteLine("USB headset is no longer available");
			}
			else if (sender is UsbHeadSet)
			{
				Log.General.WriteLine("USB headset {0} is now available", ((UsbHeadSet)sender).ReceiveAudioIP.ToString());

			}
			RaiseEvent(RefreshVoiceDevices);
		}

		public List<List<string>> GetLineStates()
		{
			var lineInfo = VxStudio.GetShowLines();
			return LineListStates(lineInfo);
		}

		/// <summary>
		/// Each line is split with SplitList, and lines with four or fewer fields are dropped.
		/// Fields 3 and 4 go through GetPhoneNumber. Example of the comment rejoin: 11 fields put
		/// fields 7 to 9 into field 7 and remove two, leaving 9 fields with the direction at index
		/// 8. A comment "a,b" therefore comes back as "a, b".
		/// </summary>
		private List<List<string>> LineListStates(List<string> lineInfo)
		{
			List<List<string>> retValue = new List<List<string>>();
			foreach (var lineData in lineInfo)
			{
				var line = SplitList(lineData);
				// The unit's quotes are gone by now, so a comma in the comment (field 7) splits it;
				// the fields between it and the last one (the direction) are joined back into it.
				if (line.Count > 9)
				{
					line[7] = string.Join(", ", line.GetRange(7, line.Count - 8));
					line.RemoveRange(8, line.Count - 9);
				}
				if (line.Count > 4)
				{
					line[3] = GetPhoneNumber(line[3]);
					line[4] = GetPhoneNumber(line[4]);
					retValue.Add(line);
				}
			}
			return retValue;
		}

		/// <summary>
		/// Only when ServerCapsContainsI is set and both '@' and ':' are present. For example,
		/// "sip:5551234@host" and "5551234@host:5060" give "5551234". Anything else is returned
		/// unchanged.
		/// </summary>
		private string GetPhoneNumber(string remote)
		{
			if (VxStudio.ServerCapsContainsI)
			{
				if (!string.IsNullOrEmpty(remote) && remote.Contains("@") && remote.Contains(":"))
				{
					remote = remote.Split('@')[0];
					if (remote.Contains(":"))
						remote = remote.Split(':')[1];
				}
			}
			return remote;
		}

		/// <summary>
		/// Non-Vx types read LiveWire data from LiveWireServerTool instead. On Vx, the first
		/// NumberOfFixedHybrids entries are skipped and positions are reported 1-based; with 2
		/// fixed hybrids, the third entry gets HybridPosition 3. Channels are filled only when the
		/// entry splits into exactly three fields whose first two parse as integers.
		/// </summary>
		public List<HybridLiveWireDesc> GetHybrids()
		{
			int pos = 0;
			List<HybridLiveWireDesc> lwDescs = new List<HybridLiveWireDesc>();
			List<string> hybridList = VxStudio.GetHybridList();
			if (SystemType != BrabevexSystemType.Vx)
			{
				lwDescs = LiveWireServerTool.GetLiveWireInfoNonVx(this.ConnectionDetails.IPAddress.ToString());
			}
			else
			{
				foreach (var hybrid in hybridList)
				{
					//We do not show the fixed hybrids (and videohybrids) so skip those items
					if (pos + 1 > VxStudio.NumberOfFixedHybrids)
					{
						var data = SplitList(hybrid);

						HybridLiveWireDesc desc = new HybridLiveWireDesc();
						desc.HybridName = hybrid;
						desc.HybridPosition = pos + 1; //These numbers are zero based
						int srcChannel;
						int destChannel;
						if (data.Count == 3 && int.TryParse(data[0], out srcChannel) && int.TryParse(data[1], out destChannel))
						{
							desc.LiveWireSourceChannel = srcChannel;
							desc.LiveWireDestinationChannel = destChannel;
						}
						lwDescs.Add(desc);
					}
					pos++;
				}

			}

			return lwDescs;
		}

		/// <summary>
		/// Splits on commas at the top level only: commas inside double quotes or inside brackets
		/// do not split. Quote characters are kept, and the outermost brackets are dropped while
		/// nested ones stay. Example: a,"b,c",[1,[2]] gives a, "b,c" and 1,[2]. A leading comma
		/// yields an empty first field, but a trailing comma adds no empty last field. Any
		/// exception is wrapped in VXParameterSplitException with the input.
		/// </summary>
		private List<string> SplitList(string data)
		{
			var ret = new List<string>();

			// return empty list, becasue data.split keeps returning ""
			if (string.IsNullOrEmpty(data))
			{
				return ret;
			}
			string word = string.Empty;
			int bracketCount = 0;
			bool inQuote = false;
			try
			{
				foreach (var c in data)
				{
					if (!inQuote)
					{//only do bracket detection if we are not in a quote
						if (c == '[') bracketCount++;
						if (c == ']') bracketCount--;
					}

					if (c == '\"')
					{
						inQuote = !inQuote;
					}

					if (inQuote)
					{
						word += c;
					}
					else if (bracketCount == 0 && c == ',')
					{
						if (!string.IsNullOrEmpty(word))
						{
							ret.Add(word.Trim());
						}
						else
						{
							ret.Add("");
						}
						word = string.Empty;
					}
					else if (!(c == '[' && bracketCount <= 1) && !(c == ']' && bracketCount < 1))
					{
						word += c;
					}
				}
				if (!string.IsNullOrEmpty(word))
				{
					ret.Add(word.Trim());
				}
			}
			catch (Exception ee)
			{
				var txt = "there was a problem splitting the data, probably a comunication problem from the server. See Inner Exception for details.";
				throw new VXParameterSplitException(data, txt, ee);
			}
			return ret;
		}

		private void Studio_OnConnectionStateChanged(object sender, EventArgs e)
		{
			bool connected = false;
			// A sender that is not a VxTcpClient is logged as disconnected.
			if (sender is VxTcpClient)
			{
				connected = ((VxTcpClient)sender).IsConnected;
			}
			string output = (connected ? "Studio has connected" : "Studio has disconnected");
			Log.General.WriteLine(output);
		}

		private void Studio_OnDataReceived(object sender, VxTcpClientDataRecievedEventArgs e)
		{
			// "pong cc" replies are left out of the verbose log; every other message is logged.
			if (e.Data.CompareTo("pong cc") != 0)
			{
				Log.General.WriteVerbose("studio OnDataReceived: " + e.Data);
			}
			// An on-air-next message is handled first and returns, so it is never treated as chat.
			if (e.Data.Contains("event studio next="))
			{
				RaiseBrabevexOnAirNextChange(e.Data);
				return;
			}
			else
			if (e.Data.Contains("event studio from="))
			{
				RaiseNewCommentMessage(e.Data);
			}
		}

		private void Studio_OnLineStateChanged(object sender, VxStudioLineStateChangedEventArgs e)
		{
			Log.General.WriteVerbose("studio Line change {0} ", new { e.Line, e.LineState, e.CallState, e.Direction, e.Remote });

			string remote = GetPhoneNumber(e.Remote);
			LineModel line = new LineModel(_brabevexModel, e.Line, e.LineState, remote, e.Hybrid, "", new CallDetailsModel { Name = e.CallerID }, "", e.Direction, e.OwnerIP);
			// Queued with the LineModel as sender and EventArgs.Empty, which ProcessEvent passes
			// through unchanged.
			EnqueueClientMessageCommand(new EventQueueItem(LineStateChanged, line));
		}

		private void VxStudio_OnStudioLinesChanged(object sender, EventArgs e)
		{
			if (!firstTime)
			{
				Log.General.WriteVerbose("studio lines change");

				if (sender is VxStudio) //Always will be :)
				{
					var lines = (sender as VxStudio).LineList;
					var lineStates = LineListStates(lines);

					if (ShowChanged != null)
					{
						EnqueueClientMessageCommand(new EventQueueItem(ShowChanged, lineStates));
					}
				}
			}
			else
			{
				firstTime = false;
			}
		}

		/// <summary>
		/// Index 18 is the length of "event studio next=", so the input must start with that
		/// prefix. Example: "event studio next=3,x" takes "3" before the first comma and queues 3
		/// as the sender. Without a comma, Substring throws and the error is only logged.
		/// </summary>
		public void RaiseBrabevexOnAirNextChange(string nextCallString)
		{
			try
			{
				int nextCall;
				int endPos = nextCallString.IndexOf(',');
				if (int.TryParse(nextCallString.Substring(18, endPos - 18), out nextCall))
				{
					if (OnAirNextChanged != null)
					{
						EnqueueClientMessageCommand(new EventQueueItem(OnAirNextChanged, nextCall));
					}
				}
			}
			catch (Exception ex)
			{
				Log.General.WriteError("Problem extracting answer next info. Error: " + ex.Message);
			}
		}

		protected void RaiseEvent(EventHandler eventToRaise)
		{
			RaiseEvent(eventToRaise, this);
		}

		/// <summary>
		/// Raises synchronously on the caller's thread, not through the queue, and handlers always
		/// receive this instance as sender.
		/// </summary>
		protected void RaiseEvent(EventHandler eventToRaise, object sender)
		{
			EventHandler handler = eventToRaise;
			if (handler != null)
			{
				handler(this, EventArgs.Empty);
			}
		}

		internal void SetNextLine(int position)
		{
			VxStudio.SetNextLine(position);
		}

		/// <summary>
		/// Example: event studio from='PC1',message='hi' loses double quotes, takes from= up to the
		/// first comma in the whole string, and trims single quotes, giving PC1 and hi. Messages
		/// starting with CodedMessage are routed to BroadcastSignIn instead of NewChatMessage.
		/// </summary>
		public void RaiseNewCommentMessage(string data)
		{
			try
			{
				data = data.Replace("\"", "");
				int startPos = data.IndexOf("from=");
				int endPos = data.IndexOf(",");
				int startMessage = data.IndexOf("message=");
				if (startPos > -1 && startMessage > -1 && endPos > -1)
				{
					int eventLen = endPos - (startPos + 5);
					var from = data.Substring(startPos + 5, eventLen);
					var message = data.Substring(startMessage + 8);

					char[] charsToTrim = { '\'' };
					from = from.Trim(charsToTrim);
					message = message.Trim(charsToTrim);

					if (message.StartsWith(CodedMessage))
					{
						BroadcastSignIn(from, message);
					}
					else
					{
						ChatMessageArgs messageArgs = new ChatMessageArgs(from, message);
						if (NewChatMessage != null)
						{
							EnqueueClientMessageCommand(new EventQueueItem(NewChatMessage, null, messageArgs));
						}
					}
				}
			}
			catch (Exception ex)
			{
				Log.General.WriteError("Problem extracting chat message. Error: " + ex.Message);
			}
		}

		public const string CodedMessage = "@-!-";

		/// <summary>
		/// Messages sent from a machine with this computer's name are ignored. Every occurrence of
		/// the marker is removed before the sign-in event is queued.
		/// </summary>
		private void BroadcastSignIn(string machineName, string message)
		{
			if (machineName.CompareTo(Environment.MachineName) != 0)
			{
				message = message.Replace(BrabevexSystem.CodedMessage, "");
				ChatMessageArgs args = new ChatMessageArgs(machineName, message);
				if (BroadcastSignInEvent != null)
				{
					EnqueueClientMessageCommand(new EventQueueItem(BroadcastSignInEvent, null, args));
				}
			}
		}

		/// <summary>
		/// Unlike Studio_OnLineStateChanged, this raises LineStateChanged synchronously, with the
		/// LineModel as sender.
		/// </summary>
		public void RaiseBrabevexLineStateChange(VxStudioLineStateChangedEventArgs lineState)
		{
			string remote = GetPhoneNumber(lineState.Remote);
			LineModel line = new LineModel(_brabevexModel, lineState.Line, lineState.LineState, remote, lineState.Hybrid, "", new CallDetailsModel { Name = lineState.CallerID }, "", lineState.Direction, lineState.OwnerIP);
			EventHandler handler = LineStateChanged;
			if (handler != null)
			{
				handler(line, EventArgs.Empty);
			}
		}

		private void VxStudio_OnCommentChanged(object sender, VxStudioLineCommentChangedEventArgs e)
		{
			//Stops sending events twice
			if (_LastSentCommentChange.Comment.CompareTo(e.Comment) != 0 || _LastSentCommentChange.LineNumber != e.LineNumber)
			{
				EnqueueClientMessageCommand(new EventQueueItem(LineCommentChanged, null, e));
			}
		}

		public void SetLineComment(int lineNumber, string comment)
		{
			// Recorded before sending, so the echo of this change is recognised when it arrives.
			_LastSentCommentChange = new VxStudioLineCommentChangedEventArgs(lineNumber, comment);
			VxStudio.SetLineComment(lineNumber, comment);
		}

		internal void BusyLinesToggle()
		{
			VxStudio.SendMessage("busy_all studio", "", "");
		}

		internal void ProfanityDelay(bool Delay)
		{
			// Delay true sends state=DOWN and false sends state=UP.
			var command = Delay ? "delay_dump studio state=DOWN" : "delay_dump studio state=UP";

			VxStudio.SendMessage(command, "", "");
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private bool _disposed;
		private CancellationTokenSource _vsetListenerToken;

		/// <summary>
		/// Releases the headset and the vset, stops the vset listener and the event queue, and
		/// closes the studio and system connections. Repeated calls do nothing.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (_disposed)
				return;

			if (disposing)
			{
				if (USBHeadSet != null)
				{
					USBHeadSet.Dispose();
				}
				if (VSet != null)
				{
					VSet.Dispose();
				}
				_vsetListenerToken?.Cancel();
				_vsetListener?.Stop();
				// Clearing the flag and then signalling wakes the loop so it exits at once instead
				// of after the 10 second wait; items still queued are not processed.
				_isRunning = false;
				_trigger.Set();
				VxStudio?.Dispose();
				VxSystem?.Dispose();
			}
			_disposed = true;
		}

		private void EnqueueClientMessageCommand(EventQueueItem eventDesc)
		{
			// Items raised after Dispose are dropped.
			if (_incomingVxStudioEventQueue is null || _isRunning == false)
				return;

			_incomingVxStudioEventQueue.Enqueue(eventDesc);

			_trigger.Set();
		}

		/// <summary>
		/// Handles one item per iteration and waits only when the queue is empty. Because the
		/// trigger is an AutoResetEvent, a Set that arrives while an item is being processed leaves
		/// it signalled, so the next wait returns immediately. The 10 second timeout makes the loop
		/// check the queue again even without a signal.
		/// </summary>
		private void ProcessClientMessageQueue()
		{
			while (_isRunning)
			{
				if (_isRunning)
				{
					EventQueueItem eventDesc;
					if (_isRunning && _incomingVxStudioEventQueue.Count != 0)
					{
						if (_incomingVxStudioEventQueue.TryDequeue(out eventDesc))
						{
							ProcessEvent(eventDesc);
						}
					}

					if (_isRunning && _incomingVxStudioEventQueue.Count == 0)
					{
						_trigger.WaitOne(10000, false);
					}
				}
			}
		}

		/// <summary>
		/// Chooses the delegate and argument casts from the delegate type stored in the item. A
		/// handler exception is logged so the loop keeps running, but later handlers in the same
		/// multicast delegate are skipped for that item.
		/// </summary>
		private void ProcessEvent(EventQueueItem eventDesc)
		{
			try
			{
				if (eventDesc.Event is EventHandler)
				{
					var e = (EventHandler)eventDesc.Event;
					var args = (EventArgs)eventDesc.EventArgs;
					e(eventDesc.EventData, args);
				}
				else if (eventDesc.Event is EventHandler<VxStudioLineCommentChangedEventArgs>)
				{
					var e = (EventHandler<VxStudioLineCommentChangedEventArgs>)eventDesc.Event;
					var args = (VxStudioLineCommentChangedEventArgs)eventDesc.EventArgs;
					e(eventDesc.EventData, args);
				}
				else if (eventDesc.Event is EventHandler<ChatMessageArgs>)
				{
					var e = (EventHandler<ChatMessageArgs>)eventDesc.Event;
					var args = (ChatMessageArgs)eventDesc.EventArgs;
					e(eventDesc.EventData, args);
				}
				else if (eventDesc.Event is EventHandler<VxStudioLinePhoneNumberChangedEventArgs>)
				{
					var e = (EventHandler<VxStudioLinePhoneNumberChangedEventArgs>)eventDesc.Event;
					var args = (VxStudioLinePhoneNumberChangedEventArgs)eventDesc.EventArgs;
					e(eventDesc.EventData, args);
				}
			}
			catch (Exception ex)
			{
				Log.General.WriteWarning("Cannot proccess event error: {0}", ex);
			}
		}

	}
}
