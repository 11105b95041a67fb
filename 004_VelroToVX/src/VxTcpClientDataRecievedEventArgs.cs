/*
 * Event arguments carrying one received line, with its transaction tag already removed.
 */
using System;

namespace VelroTo.VX {
    public class VxTcpClientDataRecievedEventArgs : EventArgs {
        private string _dataReceived = string.Empty;

        public VxTcpClientDataRecievedEventArgs(string data) {
            _dataReceived = data;
        }

        public string Data {
            get { return _dataReceived; }
        }
    }
}
