/*
 * Keeps an in-memory picture of the phone system's lines and hybrids, kept in step with the
 * BrabevexSystem that the constructor creates, and passes user actions on to that system. System
 * events come in through the private handlers. Line snapshots are merged into Lines by
 * LineStateChanged, which also moves lines between hybrids and, when a call ends, builds a
 * PhoneCallRecordDTO for CallLogPendingSave. A show change rebuilds Lines from raw string rows and
 * rebuilds Hybrids. Hybrids must be loaded by RefreshStudioHybrids before SelectedHybrid or
 * TakeOnAir can resolve a hybrid.
 */
using XScreenCloud.DTO;
using VelroTo.Common;
using VelroTo.VX;
using Core.Brabevex;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

namespace Core.Model
{
	/// <summary>
	/// Owns the BrabevexSystem it creates and disposes it in Dispose(bool); listeners subscribe to
	/// the public events rather than to the system directly.
	/// </summary>
	public class BrabevexModel : IDisposable
	{
		private BrabevexSystem _phoneSystem;
		/// <summary>
		/// One-based line position of the on-air-next line, with 0 meaning none; it changes only
		/// when the system reports a different position.
		/// </summary>
		public int OnAirNextLinePosition = 0;
		/// <summary>
		/// Stores a position rather than an object, so the selection survives RefreshStudioHybrids
		/// rebuilding Hybrids with new HybridModel instances.
		/// </summary>
		private int hybridPosition;

		public BrabevexSystemType SystemType { get { return _phoneSystem.SystemType; } }

		public HybridModel SelectedHybrid
		{
			// Null when no hybrid has the stored position, for example before hybrids are loaded
			// or while the position is still 0.
			get { return Hybrids.FirstOrDefault(h => h.HybridPosition == hybridPosition); }
			set { hybridPosition = value.HybridPosition; }
		}

		public int NumberOfFixedStudioHybridChannels
		{
			get { return _phoneSystem.VxStudio.NumberOfFixedHybrids; }
		}

		/// <summary>
		/// Number of hybrid positions that come before the first entry of Hybrids; TakeOnAir
		/// subtracts it when turning a hybrid position into a list index.
		/// </summary>
		public int HybridOffset
		{
			get
			{
				if (SystemType != BrabevexSystemType.Vx)
				{
					return 0;
				}
				return NumberOfFixedStudioHybridChannels;
			}
		}

		public bool USBHeadsetEnabled
		{
			get { return Settings.EnableUSBHeadset; }
		}

		public UsbHeadSet USBHeadset
		{
			get { return _phoneSystem.USBHeadSet; }
		}

		public VsetDevice VSet
		{
			get { return _phoneSystem.VSet; }
		}

		public SettingsModel Settings;
		/// <summary>
		/// Falls back to an empty string when there is no VxStudio; the other VxStudio-based
		/// members do no such check.
		/// </summary>
		public string StudioName { get { return _phoneSystem.VxStudio != null ? _phoneSystem.VxStudio.CurrentStudioName : ""; } }
		public string ShowName { get { return _phoneSystem.VxStudio != null ? _phoneSystem.VxStudio.CurrentShowName : ""; } }
		public string BrabevexMac { get { return _phoneSystem.MacAddress; } }
		public Version Firmware { get { return _phoneSystem.FirmwareVersion; } }
		public ConnectionInfo ConnectionDetails { get; set; }

		/// <summary>
		/// Replaced with a new list by RefreshLineStates and by a show change, so a reference held
		/// from before either call goes stale.
		/// </summary>
		public List<LineModel> Lines = new List<LineModel>();
		public List<HybridModel> Hybrids = new List<HybridModel>();
		/// <summary>
		/// Usernames gathered from sign-in chat messages; it is cleared when this client signs in
		/// or when another client joins.
		/// </summary>
		public List<String> OtherConnectedClients = new List<String>();

		bool _disposed = false;

		/// <summary>
		/// The sender is this model after a full refresh and the changed LineModel after a
		/// single-line change, so listeners can tell the two cases apart by the sender.
		/// </summary>
		public event EventHandler RefreshLinesChanged;
		public event EventHandler StudioChanged;
		public event EventHandler ShowChanged;
		public event EventHandler RefreshHybridsChanged;
		public event EventHandler<ChatMessageArgs> NewChatMessageReceived;
		public event EventHandler RefreshVoiceDevices;
		public event EventHandler<CallLogDTOArgs> CallLogPendingSave;
		public event EventHandler RefreshOnAirNextChanged;
		public event EventHandler<PhoneNumberArg> PhoneNumberChanged;

		/// <summary>
		/// The system receives the settings directly; the handlers are attached after it is
		/// constructed, so only events raised after that point reach this model.
		/// </summary>
		public BrabevexModel(ConnectionInfo _connectionInfo, SettingsModel settings)
		{
			_phoneSystem = new BrabevexSystem(this, _connectionInfo, settings);
			Settings = settings;
			_phoneSystem.LineStateChanged += _phoneSystem_LineStateChanged;
			_phoneSystem.OnAirNextChanged += _phoneSystem_OnAirNextChanged;
			_phoneSystem.LineCommentChanged += _phoneSystem_LineCommentChanged;
			_phoneSystem.NewChatMessage += _phoneSystem_NewChatMessage;
			_phoneSystem.RefreshVoiceDevices += _phoneSystem_RefreshVoiceDevices;
			_phoneSystem.ShowChanged += _phoneSystem_ShowChanged;
			_phoneSystem.AnaloguePhoneNumberChanged += _phoneSystem_AnaloguePhoneNumberChanged;
			_phoneSystem.BroadcastSignInEvent += _phoneSystem_BroadcastSignInEvent;
			ConnectionDetails = _connectionInfo;
		}

		/// <summary>
		/// Updates the cached line in place and then sends the same object through
		/// LineStateChanged, which re-merges it and raises a refresh. PhoneNumberChanged is given
		/// the list index, not the line's Position.
		/// </summary>
		private void _phoneSystem_AnaloguePhoneNumberChanged(object sender, VxStudioLinePhoneNumberChangedEventArgs e)
		{
			Log.General.WriteLine("line number change nonVx? {0}", new { e.LineNumber, e.CallerID, e.PhoneNumber, e.Direction });
			int lInx = Lines.FindIndex(l => l.Position == e.LineNumber);
			if (lInx > -1)
			{
				var updatedL = Lines[lInx];
				updatedL.RemoteNumber = e.PhoneNumber;
				updatedL.CallDetails.Number = e.PhoneNumber;
				LineStateChanged(updatedL);
				RaisePhoneNumberChange(updatedL.RemoteNumber.Trim(), lInx);
			}
		}

		private void _phoneSystem_RefreshVoiceDevices(object sender, EventArgs e)
		{
			if (RefreshVoiceDevices != null)
			{
				RefreshVoiceDevices(sender, e);
			}
		}

		private void _phoneSystem_NewChatMessage(object sender, ChatMessageArgs e)
		{
			Log.General.WriteLine("Chat message received {0}:{1}", e.Username, e.Message);
			NewChatMessageReceived?.Invoke(null, e);
			
		}

		/// <summary>
		/// On a non-idle line, a non-empty comment is parsed into call details. If parsing fails,
		/// the last known details are written back to the system, which overwrites the comment it
		/// reported. A blank comment is ignored. On an idle line the details are cleared whatever
		/// the comment holds.
		/// </summary>
		private void _phoneSystem_LineCommentChanged(object sender, VxStudioLineCommentChangedEventArgs e)
		{
			int latestLIndex = Lines.FindIndex(l => l.Position == e.LineNumber);
			if (latestLIndex > -1)
			{
				var lineChanged = Lines[latestLIndex];
				if (lineChanged.State != LineModelState.Idle)
				{
					if (e.Comment.Length > 0)
					{
						CallDetailsModel details = new CallDetailsModel(e.Comment);
						if (details.DetailsSet)
						{
							Log.General.WriteLine("Line {0} comment has changed to {1}", lineChanged.Position, e.Comment);
							Lines[latestLIndex].CallDetails = details;
							RaiseRefreshALineChange(lineChanged);
						}
						else
						{
							Log.General.WriteVerbose("Ignoring comment {0} from Line {1}. Resetting last known line comment", e.Comment, e.LineNumber);
							SetLineDetails(e.LineNumber, lineChanged.CallDetails);
						}
					}
					else
					{
						Log.General.WriteVerbose("Ignoring blank comment from Line {0}", e.LineNumber);
					}
				}
				else
				{
					Log.General.WriteVerbose("blank comment from idle Line {0}, reseting calldetails", e.LineNumber);
					Lines[latestLIndex].CallDetails = new CallDetailsModel();
					RaiseRefreshALineChange(lineChanged);
				}
			}
		}

		private void _phoneSystem_OnAirNextChanged(object sender, EventArgs e)
		{
			// The sender carries the new line position as a boxed int; any other sender type makes
			// this cast throw.
			int retLinePosition = (int)sender;
			if (retLinePosition != OnAirNextLinePosition)
			{
				Log.General.WriteLine("On air next position has changed from {0} to {1}", OnAirNextLinePosition, retLinePosition);
				OnAirNextLinePosition = retLinePosition;
				RaiseRefreshOnAirNextChange();
			}
		}

		private void _phoneSystem_LineStateChanged(object sender, EventArgs e)
		{
			// The sender is a fresh LineModel snapshot built by the system, not the object cached
			// in Lines.
			LineModel updatedLine = (LineModel)sender;
			LineStateChanged(updatedLine);

		}

		/// <summary>
		/// Merges a new snapshot into the cached line that has the same Position, carrying
		/// call-level data forward from the old snapshot. It then swaps the new object into Lines
		/// and into every hybrid holding the old one, raises a single-line refresh, and queues a
		/// call log when a call ends.
		/// </summary>
		private void LineStateChanged(LineModel updatedLine)
		{
			int latestLIndex = Lines.FindIndex(l => l.Position == updatedLine.Position);
			if (latestLIndex > -1)
			{
				LineModel stateChangedLine = Lines[latestLIndex];
				// Hybrid membership is reconciled only on a state change; a snapshot with the same
				// state but a different HybridPosition leaves Hybrids untouched.
				if (updatedLine.State != stateChangedLine.State)
				{
					UpdateHybrid(stateChangedLine, updatedLine);
					Log.General.WriteLine($"Line {stateChangedLine.Position} state has changed from {stateChangedLine.State} to {updatedLine.State}");
				}
				if (updatedLine.RemoteNumber != Lines[latestLIndex].RemoteNumber)
				{
					// A snapshot with a blank number during a call keeps the previous number
					// instead of wiping it.
					if (updatedLine.RemoteNumber.Length == 0 && updatedLine.State != LineModelState.Idle)
					{
						updatedLine.RemoteNumber = stateChangedLine.RemoteNumber;
					}
					else
					{
						// Only the first non-empty number fills CallDetails.Number, so
						// PhoneNumberChanged fires once per call from this path.
						if ((stateChangedLine.CallDetails.Number.Length == 0) && (updatedLine.RemoteNumber.Length > 0))
						{
							stateChangedLine.CallDetails.Number = updatedLine.RemoteNumber.Trim();
							RaisePhoneNumberChange(updatedLine.RemoteNumber.Trim(), latestLIndex);
						}
						Log.General.WriteLine($"Line {stateChangedLine.Position} number has changed from {stateChangedLine.RemoteNumber} to {updatedLine.RemoteNumber}");
					}
				}

				// A snapshot with no direction inherits the known direction.
				if (updatedLine.Direction == CallDirection.None)
				{
					updatedLine.Direction = stateChangedLine.Direction;
				}
				//set the call answered time only once per call
				if (updatedLine.State != LineModelState.Idle && stateChangedLine.CallAnswered.HasValue)
				{
					updatedLine.CallAnswered = stateChangedLine.CallAnswered;
				}
				else if ((updatedLine.State == LineModelState.Held || updatedLine.State == LineModelState.HeldAlternative
					|| updatedLine.State == LineModelState.Screened || updatedLine.State == LineModelState.Active || updatedLine.State == LineModelState.OnAir))
				{
					if (stateChangedLine.State == LineModelState.RingingIn || stateChangedLine.State == LineModelState.RingingOut)
					{
						updatedLine.CallAnswered = DateTime.Now;
					}
				}

				// On Idle the snapshot's own details are kept. The call log still gets the old
				// details, because SaveCallItemLog is passed the previous snapshot.
				if (updatedLine.State != LineModelState.Idle)
				{
					//retain existing call details
					updatedLine.CallDetails = stateChangedLine.CallDetails;
					updatedLine.CallerStats = stateChangedLine.CallerStats;
				}
				// The extension is always taken from the cached line, never from the snapshot.
				updatedLine.LineExtension = stateChangedLine.LineExtension;

				if (stateChangedLine.FixedFaderLine)
				{
					updatedLine.FixedFaderLine = true;
					updatedLine.HybridPosition = stateChangedLine.HybridPosition;
				}
				// A hybrid that keeps the line holds the new snapshot, so its lock and state are
				// current.
				foreach (var hybrid in Hybrids)
				{
					int held = hybrid.AssociatedLines.IndexOf(stateChangedLine);
					if (held > -1)
						hybrid.AssociatedLines[held] = updatedLine;
				}
				Lines[latestLIndex] = updatedLine;
				RaiseRefreshALineChange(updatedLine);

				// Active to Idle saves a log; Busy to Idle or Idle to Idle does not. The old
				// snapshot is logged because it holds the details, answer time and moved
				// recordings.
				if (updatedLine.State == LineModelState.Idle && stateChangedLine.State != LineModelState.Busy && stateChangedLine.State != LineModelState.Idle)
				{
					SaveCallItemLog(stateChangedLine);
				}
			}
			else
			{
				Log.General.WriteWarning("LineState change for line not in our list ", new { updatedLine.Position, updatedLine.RemoteNumber, updatedLine.State });
			}
		}

		private void _phoneSystem_ShowChanged(object sender, EventArgs e)
		{
			// The sender is the raw row list in the layout that GetLatestLineStates expects.
			var lineStates = (List<List<String>>)sender;
			var latestLines = GetLatestLineStates(lineStates);
			Lines = latestLines;
			RaiseRefreshLinesChange();
			// Rebuilding hybrids drops each old HybridModel, along with any recordings it had not
			// yet handed to a line.
			RefreshStudioHybrids(Settings.AutoRecord ? RecordingMode.Automatic : RecordingMode.Manual);
			RaiseShowChange();
		}

		/// <summary>
		/// Call time is whole seconds from answer to now, rounded; answered 90.6 seconds ago gives
		/// 91. A call that was never answered logs 0 seconds with callEnded false.
		/// </summary>
		private void SaveCallItemLog(LineModel line)
		{
			var onAir = line.CallLog.OnAir;
			var callTime = 0;
			var direction = (int)line.Direction;
			var callEnded = false;
			if (line.CallAnswered != null)
			{
				callTime = (int)Math.Round(DateTime.Now.Subtract(line.CallAnswered.Value).TotalSeconds);
				callEnded = true;
			}

			var showName = ShowName;

			var callRecordDTO = new PhoneCallRecordDTO(callTime, direction, showName, line.Position, callEnded, onAir, line.CallDetails.Name, line.CallDetails.Number, line.CallDetails.Location, line.CallDetails.Comment, line.CallDetails.SelectedDisposition.ID, (int)line.CallDetails.Gender, (int)line.CallDetails.CautionDetails.CautionLevel, line.CallDetails.CautionDetails.CautionComment);

			foreach (var rec in line.CallLog.Recordings)
			{
				// Recording start times are converted to UTC, and each recording is tagged with
				// this client's MAC and machine name.
				var record = new RecordingDTO(Settings.ClientMac, Environment.MachineName, rec.FileLocation, rec.Length, rec.StartTime.ToUniversalTime());
				callRecordDTO.Recordings.Add(record);
				Log.General.WriteVerbose($"Adding recording with location {record.FileLocation} for call {line.RemoteNumber} on line {line.Position}");
			}
			var pendingSaveArg = new CallLogDTOArgs(callRecordDTO);
			CallLogPendingSave?.Invoke(this, pendingSaveArg);

		}

		/// <summary>
		/// HybridPosition 0 means the line is on no hybrid. A change from 0 is a take on air, a
		/// change to 0 is a take off air, and a change between two non-zero positions is only
		/// logged.
		/// </summary>
		private void UpdateHybrid(LineModel existingLine, LineModel updatedLine)
		{
			if (existingLine.HybridPosition != updatedLine.HybridPosition)
			{
				if (existingLine.HybridPosition == 0)
				{
					//taken on air
					Log.General.WriteLine($"Line {updatedLine.Position} with extension {updatedLine.LineExtension} has been taken ON air to hybrid {updatedLine.HybridPosition}");
					var hInx = Hybrids.FindIndex(h => h.HybridPosition == updatedLine.HybridPosition);
					if (hInx > -1)
					{
						Hybrids[hInx].AssociatedLines.Add(updatedLine);

						// A hybrid in conference mode locks each unlocked line that joins it; the
						// lock request goes to the system and the Locked flag changes only when a
						// later snapshot arrives.
						if (!updatedLine.Locked && Hybrids[hInx].ConferenceMode)
						{
							Log.General.WriteLine("This line has joined a hybrid in conference mode, locking line.");
							LockLine(updatedLine);
						}
						Hybrids[hInx].CheckAutoRecording();
					}
				}
				else if (updatedLine.HybridPosition == 0)
				{
					//taken off air
					var hInx = Hybrids.FindIndex(h => h.HybridPosition == existingLine.HybridPosition);
					if (hInx > -1)
					{
						Log.General.WriteLine($"Line {updatedLine.Position} with extension {updatedLine.LineExtension} has been taken OFF air from hybrid {updatedLine.HybridPosition}");

						// Removes by Position rather than by object, so any snapshot of this line
						// is removed.
						Hybrids[hInx].AssociatedLines.RemoveAll(l => l.Position == existingLine.Position);
						//if its the last associated line, hybrid recording must stop
						if (Hybrids[hInx].AssociatedLines.Count == 0)
						{
							if (Hybrids[hInx].Recording)
							{
								Log.General.WriteVerbose($"call taken off hybrid {Hybrids[hInx].HybridPosition}, requesting stop recording");
								Hybrids[hInx].StopRecording();
							}

							//store associated recordings to save with line opjects
							foreach (var rec in Hybrids[hInx].Recordings)
							{
								existingLine.CallLog.Recordings.Add(rec);
							}
							Hybrids[hInx].Recordings.Clear();

						}
					}
				}
				else
				{
					//line moved from one hybrid to another?
					Log.General.WriteWarning($"Has line changed from one hybrid to another? existing line:{existingLine.LineExtension} hybrid:{existingLine.HybridPosition}. updated line:{updatedLine.LineExtension} hyrbid {updatedLine.HybridPosition}");
				}
			}
		}

		/// <summary>
		/// Rebuilds only Lines; Hybrids and their associated lines are left as they were.
		/// </summary>
		public void RefreshLineStates()
		{
			Log.General.WriteLine("Retrieving the latest lines");
			var lineStates = _phoneSystem.GetLineStates();
			var latestLines = GetLatestLineStates(lineStates);
			Lines = latestLines;
			RaiseRefreshLinesChange();

		}

		/// <summary>
		/// Row layout: index 0 is the state name, 1 the number, 2 the extension, 3 the direction, 4
		/// the hybrid position, 5 the hold state (null gives 0), 7 the comment and 8 the caption;
		/// index 6 is not read. Enum.Parse throws on an unknown state name.
		/// </summary>
		private List<LineModel> GetLatestLineStates(List<List<String>> linesStates)
		{
			List<LineModel> parsedLines = new List<LineModel>();
			// Positions follow row order and still advance past skipped NONE rows, so with rows 1
			// to 3 where row 2 is NONE, the list holds positions 1 and 3.
			int linePosition = 1;
			foreach (var line in linesStates)
			{
				var VxLineState = (VxStudioLineStateChangedEventArgs.VxLineState)Enum.Parse(typeof(VxStudioLineStateChangedEventArgs.VxLineState), line[0].Trim());
				if (VxLineState != VxStudioLineStateChangedEventArgs.VxLineState.NONE)
				{
					var number = line[1].Trim();
					var extension = line[2].Trim();
					var direction = line[3].Trim();
					var hybridPosition = line[4].Trim();
					var holdState = line[5] == null ? 0 : int.Parse(line[5].Trim());
					var comment = line[7].Trim();
					var caption = line[8].Trim();
					var locked = "";
					var modelledLine = new LineModel(this, linePosition, VxLineState, hybridPosition, holdState, direction, new CallDetailsModel(comment), extension, caption, locked);
					parsedLines.Add(modelledLine);
				}
				else
				{
					Log.General.WriteWarning("Line {0} is unavailable, please config on your Brabevex hardware", linePosition);
				}
				linePosition++;
			}
			parsedLines = ApplyOnAirNext(parsedLines);
			return parsedLines;
		}

		private List<LineModel> ApplyOnAirNext(List<LineModel> latestLines)
		{
			// Indexes the list by position minus 1 and only sets the flag, never clears it on
			// other lines.
			if (OnAirNextLinePosition > 0 && OnAirNextLinePosition <= latestLines.Count)
			{
				if (!latestLines[OnAirNextLinePosition - 1].OnAirNext)
				{
					latestLines[OnAirNextLinePosition - 1].OnAirNext = true;
					Log.General.WriteLine("Line {0} is now on air next", OnAirNextLinePosition);
				}
			}
			return latestLines;
		}

		/// <summary>
		/// Used only for RefreshHybridsChanged; the other raisers are written out separately.
		/// </summary>
		private void RaiseEvent(EventHandler eventToRaise)
		{
			if (eventToRaise != null)
			{
				eventToRaise.Invoke(this, EventArgs.Empty);
			}
		}

		private void RaiseRefreshLinesChange()
		{
			if (RefreshLinesChanged != null)
			{
				RefreshLinesChanged.Invoke(this, EventArgs.Empty);
			}
		}

		public void RaiseRefreshALineChange(LineModel lineModel)
		{
			if (RefreshLinesChanged != null)
			{
				RefreshLinesChanged.Invoke(lineModel, EventArgs.Empty);
			}
		}

		private void RaiseRefreshOnAirNextChange()
		{
			if (RefreshOnAirNextChanged != null)
			{
				RefreshOnAirNextChanged.Invoke(null, EventArgs.Empty);
			}
		}

		private void RaiseStudioChange()
		{
			if (StudioChanged != null)
			{
				StudioChanged.Invoke(this, EventArgs.Empty);
			}
		}

		private void RaiseShowChange()
		{
			if (ShowChanged != null)
			{
				ShowChanged.Invoke(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// Public so LineModel and others can raise it; the second argument is passed through
		/// unchanged.
		/// </summary>
		public void RaisePhoneNumberChange(String number, int linePosition)
		{
			if (PhoneNumberChanged != null)
			{
				PhoneNumberChanged.Invoke(this, new PhoneNumberArg(number, linePosition));
			}
		}

		#region Action Methods
		public bool ChangeActiveStudio(int studioID)
		{
			return _phoneSystem.ChangeActiveStudio(studioID);
		}
		public bool ChangeShow(int showID)
		{
			var retChangeShow = _phoneSystem.ChangeShow(showID);
			if (retChangeShow)
			{
				Log.General.WriteLine($"Changing show to {showID}");
			}
			return retChangeShow;
		}

		public void SetAsNext(LineModel model)
		{
			Log.General.WriteLine("Setting line {0} to be next on air", model.Position);
			_phoneSystem.SetNextLine(model.Position);
		}

		public Dictionary<string, string> GetStudioDict()
		{
			return _phoneSystem.VxSystem.GetStudioList();
		}

		public Dictionary<int, string> GetShowDict()
		{
			var _ = _phoneSystem.VxStudio.StudioSet;
			return _phoneSystem.VxStudio.GetShows();
		}

		/// <summary>
		/// Clears Hybrids before fetching, so Hybrids is empty while the system call runs. LiveWire
		/// channels are passed only when the system reports both a source and a destination.
		/// </summary>
		public void RefreshStudioHybrids(RecordingMode recordingMode = RecordingMode.None)
		{
			Log.General.WriteLine("Retrieving the latest studio hybrids");
			Hybrids.Clear();
			var hybrids = _phoneSystem.GetHybrids();

			foreach (var loopHybrid in hybrids)
			{
				HybridModel hybridChannel;
				if (loopHybrid.LiveWireDestinationChannel != null && loopHybrid.LiveWireSourceChannel!=null)
				{
					hybridChannel = new HybridModel(this, loopHybrid.HybridPosition, loopHybrid.HybridName, Settings.RecordingFolder, Settings.MyIPAddress, recordingMode, loopHybrid.LiveWireDestinationChannel, loopHybrid.LiveWireSourceChannel);
				}
				else
				{
					hybridChannel = new HybridModel(this, loopHybrid.HybridPosition, loopHybrid.HybridName, Settings.RecordingFolder, Settings.MyIPAddress, recordingMode);
				}
				Log.General.WriteLine($"Hybrid {hybridChannel.ChannelName} added with id={hybridChannel.HybridPosition}");
				Hybrids.Add(hybridChannel);
			}
			RaiseEvent(RefreshHybridsChanged);
		}

		/// <summary>
		/// Checks the cached Locked flag; the line object is not changed here, and the new lock
		/// state arrives through a later line state event.
		/// </summary>
		public void LockLine(LineModel line)
		{
			if (!line.Locked)
			{
				Log.General.WriteLine("Locking line {0}", line.Position);
				_phoneSystem.VxStudio.LockLine(line.Position, true);
			}
			else
			{
				Log.General.WriteWarning("Line {0} is already locked", line.Position);
			}
		}

		public void UnlockLine(LineModel line)
		{
			if (line.Locked)
			{
				Log.General.WriteLine("Unlocking line {0}", line.Position);
				_phoneSystem.VxStudio.LockLine(line.Position, false);
			}
			else
			{
				Log.General.WriteWarning("Line {0} is already unlocked", line.Position);
			}
		}


		public void TakeNext()
		{
			Log.General.WriteLine("Take the next line to air");
			_phoneSystem.VxStudio.TakeNext();
		}

		/// <summary>
		/// A fixed fader line always goes to its own hybrid; any other line goes to SelectedHybrid,
		/// which must be non-null.
		/// </summary>
		public void TakeOnAir(LineModel line)
		{
			if (line.FixedFaderLine)
			{
				TakeFixedOnAir(line, line.HybridPosition);
			}
			else
			{
				TakeOnAir(line, SelectedHybrid.HybridPosition);
			}

		}

		public void TakeOnAir(LineModel line, int hybridPosition)
		{
			// Example: with two fixed studio hybrids on a Vx system, hybrid position 3 maps to
			// index 3 - 1 - 2 = 0.
			var newHybridChannel = Hybrids[hybridPosition - 1 - HybridOffset]; //-1 because of 0 based index, minus the fixed studio hybrids
			// In normal mode a hybrid carries one call, so its current lines are held first; dump
			// and conference modes let lines share the hybrid.
			if (!newHybridChannel.DumpMode && !newHybridChannel.ConferenceMode)
			{
				if (newHybridChannel.AssociatedLines.Count > 0)
				{
					//Hold other lines first
					Log.General.WriteLine("Placing existing on air calls on hold before transfering line {0} to device {1}", line.Position, hybridPosition);

					foreach (var existingLine in newHybridChannel.AssociatedLines)
					{
						existingLine.PlaceOnHold();
					}
				}
			}
			_phoneSystem.VxStudio.TakeLine(line.Position, hybridPosition);
		}

		/// <summary>
		/// Skips the hold step, so lines already on that hybrid are left as they are.
		/// </summary>
		public void TakeFixedOnAir(LineModel line, int hybridPosition)
		{
			_phoneSystem.VxStudio.TakeLine(line.Position, hybridPosition);
		}

		public void PlaceOnHold(LineModel line)
		{
			Log.General.WriteLine("Placing line {0} on hold", line.Position);
			// The second HoldLine argument chooses between plain hold (false) and screened (true).
			_phoneSystem.VxStudio.HoldLine(line.Position, false);
		}

		public void Screened(LineModel line)
		{
			Log.General.WriteLine("Screening line {0}", line.Position);
			_phoneSystem.VxStudio.HoldLine(line.Position, true);
		}

		/// <summary>
		/// Sends the details as a formatted comment; the system's comment-change event then brings
		/// them back through _phoneSystem_LineCommentChanged.
		/// </summary>
		public void SetLineDetails(int lineNumber, CallDetailsModel callDetails)
		{
			Log.General.WriteLine("Setting line {0} details to name:{1} number:{2} location:{3} comment:{4} Disposition:{5} Caution:{6} CautionLevel:{7} Gender:{8} ", lineNumber, callDetails.Name, callDetails.Number, callDetails.Location, callDetails.Comment, callDetails.SelectedDisposition.ID, callDetails.CautionDetails.CautionComment, callDetails.CautionDetails.CautionLevel.ToString(), callDetails.Gender.ToString());
			var lineComment = callDetails.BrabevexFormat();
			_phoneSystem.SetLineComment(lineNumber, lineComment);
		}

		public void DropLine(int linePos)
		{
			Log.General.WriteLine("Dropping line {0}", linePos);
			_phoneSystem.VxStudio.DropLine(linePos);
		}

		public void SendChatMessage(string userName, string message)
		{
			Log.General.WriteLine($"Sending chat message {userName}:{message}");
			_phoneSystem.VxStudio.SendChatMessage(userName, message);
		}



		#endregion
		public bool DialFromHybrid(string number, int hybridPosition)
		{
			// Picks the first idle line in list order, which is the lowest idle position.
			var freeLine = Lines.FirstOrDefault(l => l.State == LineModelState.Idle);
			return DialFromHybrid(number, hybridPosition, freeLine);
		}

		public bool DialFromHybrid(string number, int hybridPosition, LineModel freeLine)
		{
			if (freeLine != null)
			{
				Log.General.WriteLine("Device {0} dialing {1} on line {2}", hybridPosition, number, freeLine.Position);
				_phoneSystem.VxStudio.CallLine(freeLine.Position, number, hybridPosition);
				return true;
			}
			else
			{
				Log.General.WriteLine("Device {0} cannot dial {1} as there are no free lines", hybridPosition, number);
				return false;
			}
		}

		/// <summary>
		/// Relies on the declared order of LicenseType, so reordering its members changes which
		/// licenses enable the device.
		/// </summary>
		public void UpdateVoiceDevice(LicenseType license)
		{
			// Any license above Lite enables the voice device.
			_phoneSystem.UpdateVoiceDevice(license > LicenseType.Lite);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The _disposed guard makes repeated Dispose calls do nothing after the first.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (_disposed)
				return;

			if (disposing)
			{
				if (_phoneSystem != null)
					_phoneSystem.Dispose();
			}
			_disposed = true;
		}

		public void BusyLinesToggle()
		{
			Log.General.WriteLine("Busy Lines toggle button pressed");
			_phoneSystem.BusyLinesToggle();
		}

		public void ProfanityDelay(bool Delay)
		{
			var direction = Delay ? "Delay button held" : "Delay button released";
			Log.General.WriteLine(direction);
			_phoneSystem.ProfanityDelay(Delay);
		}

		public void BroadcastSignIn()
		{
			// Clears the list before announcing, so it is refilled from the replies to this
			// sign-in.
			OtherConnectedClients.Clear();
			Log.General.WriteLine("Broadcast sign in");
			_phoneSystem.VxStudio.SendChatMessage(Environment.MachineName, $"@-!-Has joined the chat.");
		}

		private void RespondSignIn()
		{
			Log.General.WriteLine("Responding to Sign in");
			_phoneSystem.VxStudio.SendChatMessage(Environment.MachineName, $"@-!-Welcome to the chat.");
		}

		/// <summary>
		/// A join message clears the list and sends a welcome reply; a welcome message only logs.
		/// The sender's name is added after either check, even when neither prefix matches, and
		/// repeats are not removed.
		/// </summary>
		private void _phoneSystem_BroadcastSignInEvent(object sender, ChatMessageArgs e)
		{
			if (e != null)
			{
				if (e.Message.StartsWith("Has joined the chat."))
				{
					OtherConnectedClients.Clear();
					Log.General.WriteLine($"{e.Username} has connected to the Brabevex unit.");
					RespondSignIn();
				}
				else
				{
					if (e.Message.StartsWith("Welcome to the chat."))
					{
						Log.General.WriteLine($"{e.Username} is already connected to the Brabevex unit.");
					}
				}
				OtherConnectedClients.Add(e.Username);
			}
		}
	}
}
