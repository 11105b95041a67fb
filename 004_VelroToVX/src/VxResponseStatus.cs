/*
 * Lifecycle states of a pending command, set by senders and by the receive handler.
 */
namespace VelroTo.VX {
    internal enum VxResponseStatus {
        Incomplete = 0,
        Completed = 1,
        Failed = 2,
        FireAndForget = 3,
        PassThrough = 4,
        Error = 5
    }
}
