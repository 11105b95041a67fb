using System;
using System.Net;

namespace VelroTo.VX {
    /// <summary>The unit answered a command with its failure reply.</summary>
    [Serializable]
    public class VxResponseException : VXException {
        public VxResponseException(string message, string response)
            : base(string.Format("{0} failed - {1}", message, response)) {
            Response = response;
        }

        public string Response { get; private set; }
    }

    /// <summary>No reply to a command came within the wait time.</summary>
    [Serializable]
    public class VxSendTimeoutException : VXException {
        public VxSendTimeoutException(string message, TimeSpan timeout)
            : base(string.Format("{0} - no reply within {1}", message, timeout)) {
            Timeout = timeout;
        }

        public TimeSpan Timeout { get; private set; }
    }

    /// <summary>Connecting or logging in to the unit failed.</summary>
    [Serializable]
    public class VXConnectionFailedException : VXException {
        public VXConnectionFailedException(IPEndPoint endPoint)
            : base(string.Format("Could not connect and log in to {0}", endPoint)) {
            EndPoint = endPoint;
        }

        public IPEndPoint EndPoint { get; private set; }
    }

    /// <summary>A reply could not be split into its parameters or list items.</summary>
    [Serializable]
    public class VXParameterSplitException : VXException {
        public VXParameterSplitException(string data, string message, Exception inner)
            : base(message, inner) {
            SplitData = data;
        }

        public string SplitData { get; private set; }
    }
}
