using System;
using BbTelnet = PrideVex.Network.BinaryClientSimple;
using System.Net;
using VelroTo.Common;

namespace Core.Tools
{
    /// <summary>
    /// This class connects to the local XScreenUpdater and asks it to install a given version
    /// </summary>
    public class UpdaterComms
    {
        /// <summary>
        /// Connects to client updater and requests install of the given version
        /// </summary>
        public bool RequestUpdate(Version version)
        {
            bool result = false;

            try
            {
                Log.General.WriteLine("Contacting XScreenUpdater to install version {0}", version);
                // The updater listens on loopback port 3050; 500 is passed as the connect time
                // limit.
                BbTelnet updater = new BbTelnet(IPAddress.Loopback, 3050, false, 500);
                // If no connection is made, false is returned without an exception.
                if (updater.IsConnected())
                {
                    // The request is just the version string, with no reply awaited.
                    updater.SendData(version.ToString());

                    updater.Close();
                    result = true;
                }
            }
            catch (Exception ex)
            {
                Log.General.WriteError("Failed to contact xscreenupdater to trigger install of version {0} Error: {1}", version, ex.Message);
            }
            return result;
        }
    }
}
