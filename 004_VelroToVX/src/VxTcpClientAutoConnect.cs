namespace VelroTo.VX
{
    /// <summary>
    /// Starts retrying the connection every 3 s after a disconnect event and stops once a connect
    /// succeeds.
    /// </summary>
    public class VxTcpClientAutoConnect : VxTcpClient
    {
        #region Private Variables
        private System.Timers.Timer _retryConnectionTimer = new System.Timers.Timer(3000); 
        private readonly object _retryLock = new object();
        #endregion

        #region Constructors
        public VxTcpClientAutoConnect(System.Net.IPAddress address, string userName, string password) : base(address, userName, password) {
            _retryConnectionTimer.Elapsed += _retryConnectionTimer_Elapsed;
        } 
        #endregion

        #region Private Methods
        protected override void RaiseConnectionStateChanged(bool isConnected) {
            Log.WriteLine("{0} - Connected state changed to - {1}", this.ToString(), isConnected);
            if (!isConnected) {
                _retryConnectionTimer.Start();
            }
            else {
                _retryConnectionTimer.Stop();
            }
            base.RaiseConnectionStateChanged(isConnected);
        }  
        #endregion

        #region Public Methods
        public override void Dispose() {
            _retryConnectionTimer.Dispose();
            base.Dispose();
        }

        /// <summary>
        /// Stops retrying so that a deliberate disconnect stays disconnected.
        /// </summary>
        public override void Disconnect() {
            base.Disconnect();
            // Waits for a running retry to end, so that the retry cannot start the timer again.
            lock (_retryLock) {
                _retryConnectionTimer.Stop();
            }
        }  
        #endregion

        #region Private Events
        private void _retryConnectionTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e) {
            // Stopped while Connect runs so that overlapping timer ticks don't start parallel
            // attempts. Connect's own Disconnect takes the lock on this thread.
            lock (_retryLock) {
                _retryConnectionTimer.Stop();
                if (!Connect()) {
                    _retryConnectionTimer.Start();
                }
            }
        }  
        #endregion
    }
}
