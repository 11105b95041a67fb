/*
 * Tracks one hybrid position: the lines attached to it, an optional recorder and the recordings it
 * has produced. AssociatedLines starts empty and is set or filled through its public property, and
 * State and ConferenceMode are recomputed from that list on each read. Line actions such as hold,
 * drop, lock and dial are forwarded to the shared BrabevexModel. The recorder exists only when
 * both LiveWire channels are given, and a successful stop appends a RecordingModel to Recordings.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace Core.Model
{
    /// <summary>
    /// This models one hybrid on the phone system. It tracks the lines attached to it, runs the
    /// recorder for it, and passes line actions on to the BrabevexModel.
    /// </summary>
    public class HybridModel
    {
        /// <summary>
        /// Backing field for Recording; only its setter changes it, so logging and the event stay
        /// in step with the value.
        /// </summary>
        private Boolean _recording;
        /// <summary>
        /// Performs every line and dial operation this class forwards, and supplies the studio and
        /// show names for recordings.
        /// </summary>
        private BrabevexModel _brabevexModel;
        /// <summary>
        /// Null unless both LiveWire channels were given to the constructor; the recording methods
        /// check for null before use.
        /// </summary>
        private Core.Brabevex.Recording.VxHybridRecorder _recorder;

        public int HybridPosition { get; set; }
        public String ChannelName { get; set; }

        public List<LineModel> AssociatedLines
        {
            get { return _associatedLines; }
            set { _associatedLines = value; }
        }

        public Boolean ConferenceMode
        {
            get
            {
                // True as soon as any one attached line is locked.
                return AssociatedLines.Exists(l => l.Locked == true);
            }
        }

        public Boolean DumpMode { get; set; }

        public HybridModelState State
        {
            get
            {
                // Derived only from the line count: zero is Idle, one is OnAir, two or more is
                // OnAirMultipleLines; the lines' own states are not consulted.
                if (AssociatedLines.Count == 0)
                {
                    return HybridModelState.Idle;
                }
                else if (AssociatedLines.Count == 1)
                {
                    return HybridModelState.OnAir;
                }
                else
                {
                    return HybridModelState.OnAirMultipleLines;
                }
            }
        }

        /// <summary>
        /// Its initial list is replaced by a new one in the constructor.
        /// </summary>
        private List<LineModel> _associatedLines = new List<LineModel>();

        public int? StudioLiveWireChannel { get; set; }

        public int? CallerLiveWireChannel { get; set; }

        public Boolean Recording
        {
            get { return _recording; }
            private set
            {
                // Logging and RecordingChanged happen only on a real change, so setting true twice
                // raises one event.
                var recordingChanged = _recording != value;
                _recording = value;
                if (recordingChanged)
                {
                    VelroTo.Common.Log.General.WriteVerbose(String.Format("Hybrid: {0}  recording set to {1}", HybridPosition, value));
                    if (RecordingChanged != null)
                    {
                        RecordingChanged(this, new EventArgs());
                    }
                }
            }
        }
        public event EventHandler RecordingChanged;

        /// <summary>
        /// None blocks StartRecording outright; Automatic also lets CheckAutoRecording start a
        /// recording.
        /// </summary>
        public RecordingMode AllowRecording { get; set; }

        //recording data
        public List<RecordingModel> Recordings = new List<RecordingModel>();

        /// <summary>
        /// Constructor for the hybrid model.
        /// </summary>
        /// <param name="brabevexModel">the brabevex model used to perform operations on the hybrid</param>
        /// <param name="hybridPos">the physical hybrid position on the brabevex</param>
        /// <param name="channelName">the name of the hybrid</param>
        /// <param name="recordingFolder">recording</param>
        /// <param name="myIP">my local ip</param>
        /// <param name="recordMode"></param>
        /// <param name="studioLWChannel">the studio livewire channel</param>
        /// <param name="callerLWChannel">the caller livewire channel</param>
        public HybridModel(BrabevexModel brabevexModel, int hybridPos, string channelName, string recordingFolder, IPAddress myIP, RecordingMode recordMode,
                            int? studioLWChannel = null, int? callerLWChannel = null)
        {
            HybridPosition = hybridPos;
            ChannelName = channelName;
            AssociatedLines = new List<LineModel>();
            _brabevexModel = brabevexModel;
            DumpMode = false;
            AllowRecording = recordMode;

            StudioLiveWireChannel = studioLWChannel;
            CallerLiveWireChannel = callerLWChannel;
            // Both channel numbers are needed to build the recorder; if either is missing, the
            // recording methods do nothing.
            if( studioLWChannel != null )
            {
                if ( CallerLiveWireChannel != null )
                {
                    _recorder = new Core.Brabevex.Recording.VxHybridRecorder(myIP.ToString(), StudioLiveWireChannel.Value, CallerLiveWireChannel.Value, recordingFolder);
                }
            }
        }

        public void CheckAutoRecording()
        {
            // This starts recording only in automatic mode and only when not already recording,
            // so repeated calls do not restart a recording in progress.
            if( AllowRecording == RecordingMode.Automatic &&
                Recording == false )
            {
                StartRecording();
            }
        }

        public void StartRecording()
        {
            if( AllowRecording != RecordingMode.None )
            {
                if( _recorder != null )
                {
                    try
                    {
                        // Recording becomes true only after the recorder starts without throwing;
                        // on failure the error is logged and Recording keeps its old value.
                        _recorder.StartRecording(_brabevexModel.StudioName, _brabevexModel.ShowName, HybridPosition);
                        Recording = true;
                    }
                    catch( Exception ex )
                    {
                        VelroTo.Common.Log.General.WriteError(String.Format("Hybrid {0} cannot start recording. Error: {1}", HybridPosition, ex.Message) );
                    }
                }
            }
        }

        public void StopRecording()
        {
            // Does nothing unless Recording is true, so a recorder that never started yields no
            // RecordingModel.
            if( Recording )
            {
                try
                {
                    // If the recorder's stop throws, the following steps are skipped, Recording
                    // stays true and nothing is added.
                    if( _recorder != null )
                        _recorder.StopRecording();
                    Recording = false;

                    if ( _recorder != null  )
                    {
                        // Within this class, only this step adds to Recordings, taking the file
                        // path, length and start time from the recorder after it stops.
                        RecordingModel recording = new RecordingModel();
                        recording.FileLocation = _recorder.Recorder.FilePath;
                        recording.Length = _recorder.Recorder.Length;
                        recording.StartTime = _recorder.Recorder.StartTime;
                        Recordings.Add(recording);
                    }
                }
                catch( Exception ex )
                {
                    VelroTo.Common.Log.General.WriteError(String.Format("Hybrid {0} cannot stop recording. Error: {1}", HybridPosition, ex.Message));
                }
            }
        }

        public void HoldAllLines()
        {
            // Iterates over a copy, so a call that changes AssociatedLines does not break the
            // loop; each LineModel.PlaceOnHold picks headset, VSet or the BrabevexModel by its own
            // state.
            foreach (LineModel line in AssociatedLines.ToArray())
            {
                line.PlaceOnHold();
            }
        }

        public void DropAllLines()
        {
            // Drops each line by its position through BrabevexModel, also over a copy of the list.
            foreach (LineModel line in AssociatedLines.ToArray())
            {
                _brabevexModel.DropLine(line.Position);
            }
        }

        public void LockLines()
        {
            foreach (LineModel line in AssociatedLines.ToArray())
            {
                _brabevexModel.LockLine(line);
            }
        }

        public void UnlockLines()
        {
            foreach (LineModel line in AssociatedLines.ToArray())
            {
                _brabevexModel.UnlockLine(line);
            }
        }
    
        public void DialFromHybrid(string number)
        {
            // Dialling is ignored unless no lines are attached, and nothing reports that it was
            // skipped.
            if (State == HybridModelState.Idle)
            {
                _brabevexModel.DialFromHybrid(number, HybridPosition);
            }
        }

        public void DialFromHybrid(string number, LineModel line)
        {
            if (State == HybridModelState.Idle)
            {
                _brabevexModel.DialFromHybrid(number, HybridPosition, line);
            }
        }
    }
}
