/*
 * Client variants that connect and log in inside the constructor, throwing
 * VXConnectionFailedException with the unit's endpoint when that fails.
 */
namespace VelroTo.VX
{
    public class VxTcpClientImmediateConnect : VxTcpClient
    {
        public VxTcpClientImmediateConnect(System.Net.IPAddress address, string userName, string password) : base(address, userName, password)
        {
            // On failure the half-open socket is torn down before throwing, so no connection
            // outlives the failed object.
            if (!Connect())
            {
                Disconnect();
                throw new VXConnectionFailedException(new System.Net.IPEndPoint(address, VX_SERVER_PORT));
            }
        }

        public VxTcpClientImmediateConnect(System.Net.IPAddress address, string userName, string password, bool bypassTrxIds)
            : base(address, userName, password)
        {
            // Set before Connect, so the capabilities query and the login already go out untagged,
            // under the key 0 that the receive handler looks up.
            SuppressTransactionIdCheck = bypassTrxIds;
            if (!Connect())
            {
                Disconnect();
                throw new VXConnectionFailedException(new System.Net.IPEndPoint(address, VX_SERVER_PORT));
            }
        }
    }
}
