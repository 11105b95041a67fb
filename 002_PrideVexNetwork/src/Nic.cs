/*
 * Reads the machine's network adapters and resolves host names to IP addresses. GetAdapters calls
 * the native GetAdaptersInfo into an unmanaged buffer and walks the returned linked list,
 * marshalling each node into an IPAdapterInfo. GetFirstMacAddress and GetFirstAdapterName pass
 * that list through IsRelevantNic (wired Ethernet or 802.11, and nothing naming Bluetooth) and
 * take the first match in the order the native call returned them. The remaining methods use the
 * managed NetworkInterface and Dns classes: they list interfaces that are up and not tunnel or
 * loopback, or turn a literal address or host name into an IPAddress.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;

namespace PrideVex.Network
{
    public class Nic
    {
        /// <summary>
        /// Values are read straight from the native adapter record's type field, so each member
        /// must keep its numeric value.
        /// </summary>
        public enum AdapterType
        {
            MibIfTypeOther = 1, // Some other type of network interface. 
            MibIfTypeEthernet = 6, // An Ethernet network interface. 
            MibIfTypeTokenring = 9, // A token ring network interface. 
            MibIfTypeFddi = 15, // A Fiber Distributed Data Interface (FDDI) network interface. 
            MibIfTypePpp = 23, // A Point-to-Point (PPP) network interface. 
            MibIfTypeLoopback = 24, // A software loopback network interface. 
            MibIfTypeSlip = 28, // An Serial Line Internet Protocol (SLIP) network interface. 
            MibIfTypeIeee80211 = 71 // An IEEE 802.11 wireless network interface.
        }

        /// <summary>
        /// PtrToStructure fills these fields in declaration order, so their order, types and fixed
        /// sizes must keep matching the native adapter record. Moving or resizing one field shifts
        /// every field after it.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public class IPAdapterInfo
        {
            /// <summary>
            /// Pointer to the next adapter record in the same native buffer, or zero on the last
            /// one. GetAdapters follows it.
            /// </summary>
            public IntPtr Next;
            public Int32 ComboIndex;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MaxAdapterNameLength + 4)]
            public String AdapterName;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MaxAdapterDescriptionLength + 4)]
            public String AdapterDescription;
            public Int32 AddressLength;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = MaxAdapterAddressLength)]
            public Byte[] Address;
            public Int32 Index;
            public AdapterType Type;
            public Int32 DhcpEnabled;
            public IntPtr CurrentIpAddress;
            /// <summary>
            /// The first address entry is embedded inline, so its IpAddress is readable directly.
            /// Any further entries are reached only through its own Next pointer, which nothing
            /// here follows.
            /// </summary>
            public IPAddrString IpAddressList;
            public IPAddrString GatewayList;
            public IPAddrString DhcpServer;
            public Int32 HaveWins;
            public IPAddrString PrimaryWinsServer;
            public IPAddrString SecondaryWinsServer;
            public Int32 LeaseObtained;
            public Int32 LeaseExpires;
        }

        [DllImport("iphlpapi.dll", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern int GetAdaptersInfo(IntPtr pAdapterInfo, ref UInt64 pOutBufLen);

        private const int MaxAdapterDescriptionLength = 128;
        private const int MaxAdapterNameLength = 256;
        private const int MaxAdapterAddressLength = 8;

        [StructLayout(LayoutKind.Sequential)]
        public struct IPAddrString
        {
            public IntPtr Next;
            public IPAddressString IpAddress;
            public IPAddressString IpMask;
            public Int32 Context;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct IPAddressString
        {
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 16)]
            public String value;
        }

        /// <summary>
        /// Returns an empty list when the native call returns anything other than success,
        /// including a second failure after the buffer has been resized.
        /// </summary>
        public static List<IPAdapterInfo> GetAdapters()
        {
            var adapters = new List<IPAdapterInfo>();
            var adapterInfoSize = Marshal.SizeOf(typeof(IPAdapterInfo));
            // Populate a buffer to get the buffer size that we will need
            var buffer = Marshal.AllocHGlobal(adapterInfoSize);
            var outBufLen = Convert.ToUInt64(adapterInfoSize);

            var ret = GetAdaptersInfo(buffer, ref outBufLen);
            // ERROR_BUFFER_OVERFLOW == 111
            if (ret == 111)
            {
                // ReAlloc required buffer size
                buffer = Marshal.ReAllocHGlobal(buffer, new IntPtr(Convert.ToInt64(outBufLen)));
                ret = GetAdaptersInfo(buffer, ref outBufLen);
            }
            if (ret == 0)
            {
                // Each adapter is marshalled into a managed object, so the list stays usable after
                // the buffer is freed at the end of the method.
                var posPtr = buffer;
                // Marshal the returned buffer to a structure via a helper function
                do
                {
                    var adapter = (IPAdapterInfo)Marshal.PtrToStructure(posPtr, typeof(IPAdapterInfo));
                    adapters.Add(adapter);
                    // Get value of Next from the struct
                    posPtr = adapter.Next;
                } while (!posPtr.Equals(IntPtr.Zero));
                // Next will be zero at the end of the list
            }
            // Free the buffer
            Marshal.FreeHGlobal(buffer);
            return adapters;
        }

        /// <summary>
        /// Logs every relevant adapter, then returns the MAC of the first relevant one, or null
        /// when none passes IsRelevantNic.
        /// </summary>
        public static string GetFirstMacAddress()
        {
            var adapters = GetAdapters();

            // Only the verbose logging is guarded. An error while formatting a log line is logged
            // and does not stop the MAC lookup below.
            try
            {
                foreach (var a in adapters.Where(IsRelevantNic))
                {
                    if (Log.General != null) Log.General.WriteVerbose("NIC: {0} - Type:{1} Mac:{2} IP:{3}", a.AdapterDescription, a.Type, MacAddressToString(a), a.IpAddressList.IpAddress.value);
                }
            }
            catch (Exception e)
            {
                if (Log.General != null) Log.General.WriteError(e.ToString());
            }

            // The loop returns on its first iteration, so only the first relevant adapter is used.
            foreach (var a in adapters.Where(IsRelevantNic))
            {
                if (Log.General != null) Log.General.WriteLine("Primary NIC: {0}", a.AdapterDescription);
                return MacAddressToString(a);
            }
            return null;
        }

        public static string GetFirstAdapterName()
        {
            var adapters = GetAdapters();

            // Returns the description rather than the adapter name, or null when no adapter is
            // relevant.
            return adapters.Where(adapter => IsRelevantNic(adapter)).Select(adapter => adapter.AdapterDescription).FirstOrDefault();
        }

        /// <summary>
        /// Formats the first AddressLength bytes as two-digit uppercase hex separated by dashes.
        /// For example, bytes 0x00, 0x1A, 0xB2 give "00-1A-B2". A zero length gives an empty
        /// string.
        /// </summary>
        public static string MacAddressToString(IPAdapterInfo entry)
        {
            var s = new System.Text.StringBuilder();
            for (var i = 0; i <= entry.AddressLength - 1; i++)
            {
                s.AppendFormat("{0:X2}-", entry.Address[i]);
            }
            return s.ToString().TrimEnd('-');
        }

        /// <summary>
        /// Upper-casing both strings makes the Bluetooth match case-insensitive. An Ethernet-type
        /// adapter whose name or description contains "bluetooth" is rejected.
        /// </summary>
        public static bool IsRelevantNic(IPAdapterInfo adapter)
        {
            var type = adapter.Type;
            return (type == AdapterType.MibIfTypeEthernet || type == AdapterType.MibIfTypeIeee80211) &&
                !adapter.AdapterName.ToUpperInvariant().Contains("BLUETOOTH") &&
                !adapter.AdapterDescription.ToUpperInvariant().Contains("BLUETOOTH");           
        }

        /// <summary>
        /// Maps each up, non-tunnel, non-loopback interface name to an IPv4 address. The value is
        /// null when the interface has no IPv4 unicast address.
        /// </summary>
        public static Dictionary<string, IPAddress> GetAvailableNetworkAdapters()
        {

            var availableNetworkAdapters = new Dictionary<string, IPAddress>();
            var nics = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces();
            foreach (var nic in nics)
            {
                if (nic.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up &&
                    nic.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Tunnel &&
                    nic.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Loopback)
                {
                    IPAddress ipAddress = null;
                    // The loop keeps overwriting the variable, so the last IPv4 unicast address
                    // listed wins. IPv6 addresses are ignored.
                    foreach (var ip in nic.GetIPProperties().UnicastAddresses)
                    {
                        if (ip.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                        {
                            ipAddress = ip.Address;
                        }
                    }
                    // On a repeated interface name, the first entry is kept and the later one is
                    // only logged as a warning.
                    if (!availableNetworkAdapters.ContainsKey(nic.Name))
                    {
                        availableNetworkAdapters.Add(nic.Name, ipAddress);
                        if (Log.Instance != null) Log.General.WriteLine("Network card added to collection (Name-{0}, IPAddress-{1}, Description-{2})", nic.Name, ipAddress, nic.Description);
                    }
                    else
                    {
                        if (Log.Instance != null) Log.General.WriteWarning("Network card NOT added to collection, key already present (Name-{0}, IPAddress-{1}, Description-{2})", nic.Name, ipAddress, nic.Description);
                    }
                }
            }
            return availableNetworkAdapters;
        }

        /// <summary>
        /// Gets the IP address based on a string or a hostname
        /// </summary>
        /// <param name="hostNameOrAddress"></param>
        /// <returns></returns>
        public static IPAddress GetIp4(string hostNameOrAddress)
        {

            IPAddress ip;
            if (IPAddress.TryParse(hostNameOrAddress, out ip))
            {
                return ip;
            }
            return Dns.GetHostEntry(hostNameOrAddress).AddressList.FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork);
        }

        public static IPAddress GetIpAddress(string addressFrom)
        {
            if (System.Text.RegularExpressions.Regex.Match(addressFrom, @"\b\d{1,3}\.\d{1,3}\.\d{1,3}\.\d{1,3}\b").Success)
            {
                return IPAddress.Parse(addressFrom);
            }
            // Takes the first DNS result whatever its family. An empty result list makes the
            // indexer throw.
            return Dns.GetHostEntry(addressFrom).AddressList[0];
        }

        /// <summary>
        /// Returns the last IPv4 unicast address of the first qualifying interface that has an IPv4
        /// gateway. That value is null if the interface has a gateway but no IPv4 unicast address.
        /// With no such interface, falls back to resolving the local host name through GetIp4.
        /// </summary>
        public static IPAddress LookupLocalIp4()
        {
            var nics = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces();
            foreach (var nic in nics)
            {
                if (nic.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up &&
                    nic.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Tunnel &&
                    nic.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Loopback)
                {
                    IPAddress ipAddress = null;
                    var ipProperties = nic.GetIPProperties();
                    foreach (var ip in ipProperties.UnicastAddresses)
                    {
                        if (ip.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                        {
                            ipAddress = ip.Address;
                        }
                    }
                    if (ipProperties.GatewayAddresses.Any(g => g.Address.AddressFamily == AddressFamily.InterNetwork))
                    {
                        return ipAddress;
                    }
                }
            }
            return GetIp4(Dns.GetHostName());
        }
    }
}
