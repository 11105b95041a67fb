using System;
using XScreenCloud.DTO;

namespace Core.Model
{
    /// <summary>
    /// An event args class supplying the basic details of any log request for this client.
    /// </summary>
    public class ClientLogRequestDetailsDTOArgs : System.EventArgs
    {
        /// <summary>
        /// The details of the log request called by the server.
        /// </summary>
        public ClientLogRequestDetailsDTO LogsRequested;


        /// <summary>
        /// A constructor for this EventArg
        /// </summary>
        /// <param name="logRequested"></param>
        public ClientLogRequestDetailsDTOArgs(ClientLogRequestDetailsDTO logRequested)
        {
            LogsRequested = logRequested;
        }
        
    }
}
