using ZenreNo.Audio;
using System;
using System.Net;
namespace Core.Tools
{
    /// <summary>
    /// Serializable so a session's audio details can be copied as a whole; the events are declared
    /// but never raised here.
    /// </summary>
    [Serializable]
    public class PhonecallAudioDetails : ISession
    {
        private Guid _Guid;
        private Guid _RecordGuid;
        private string _RemoteSDPBody;
        private string _LocalSDPBody;
        private IPEndPoint _LocalAudioEndpoint;
        private bool _Received;
        private TimeSpan _Jitter;

        /// <summary>
        /// Only the local audio endpoint can change after construction; every other value is fixed.
        /// </summary>
        public PhonecallAudioDetails(Guid guid, Guid recordGuid, string remoteSdp, string localSdp, IPEndPoint localAudioEndpoint, bool received, TimeSpan jitter)
        { 
            _Guid = guid;
            _RecordGuid = recordGuid;
            _RemoteSDPBody = remoteSdp;
            _LocalSDPBody = localSdp;
            _LocalAudioEndpoint = localAudioEndpoint;
            _Received = received;
            _Jitter = jitter;
        }

        public bool Received
        {
            get { return _Received; }
        }

        public TimeSpan Jitter
        {
            get
            {
                return _Jitter;
            }
        }

        public IPEndPoint LocalAudioEndpoint
        {
            get { return _LocalAudioEndpoint; }
            set { _LocalAudioEndpoint = value; }
        }

        /// <summary>
        /// Contains local session description body used during negotiation.
        /// </summary>
        public string LocalSDPBody
        {
            get { return _LocalSDPBody; }
        }

        /// <summary>
        /// Explicit interface members give ISession the SDP bodies under its own names.
        /// </summary>
        string ISession.LocalAudioDetails
        {
            get { return LocalSDPBody; }
        }

        /// <summary>
        /// Phonecall recordset that this session is associated with.
        /// </summary>
        public Guid PhonecallRecordGuid
        {
            get { return _RecordGuid; }
        }

        /// <summary>
        /// Guid that identifies this session.
        /// </summary>
        public Guid PhonecallSessionGuid
        {
            get { return _Guid; }
        }

        /// <summary>
        /// Contains remote session description body, comes from remote party after INVITE is sent to them with LocalSDPBody.
        /// </summary>
        public string RemoteSDPBody
        {
            get { return _RemoteSDPBody; }
        }

        string ISession.RemoteAudioDetails
        {
            get { return RemoteSDPBody; }
        }

        public event EventHandler SessionCancelled;
        public event EventHandler SessionEnded;
        public event EventHandler SessionUnheld;
    }
}
