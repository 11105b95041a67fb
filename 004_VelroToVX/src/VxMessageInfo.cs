namespace VelroTo.VX {
    /// <summary>
    /// A command sent to the unit, keyed by its transaction id, and what came back for it: the
    /// reply text after the success or failure prefix that it started with.
    /// </summary>
    public class VxMessageInfo {
        public VxMessageInfo(string message, string successPrefix = "", string failurePrefix = "") {
            Message = message;
            SuccessPrefix = successPrefix;
            FailurePrefix = failurePrefix;
        }

        public int ID;
        public string Message;
        public string SuccessPrefix;
        public string FailurePrefix;
        internal VxResponseStatus ResponseStatus;
        public string Response;
        public bool? Success;

        public override string ToString() {
            return string.Format("{0} - {1}", ID, Message);
        }
    }
}
