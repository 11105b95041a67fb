using PrideVex.Network;
using VelroTo.Common;
using System;
using System.Collections.Generic;
using System.Net;

namespace Core.Brabevex
{
    /// <summary>
    /// Result for one hybrid: a fixed name and position, plus the channels read from the reply
    /// lines.
    /// </summary>
    public class HybridLiveWireDesc
    {
        public string HybridName { get; set; }
        public int HybridPosition { get; set; }

        /// <summary>
        /// Null when the reply had no line for this hybrid, 0 when the line gave no usable address,
        /// and negative for a 239.193 address.
        /// </summary>
        public int? LiveWireSourceChannel { get; set; }
        public int? LiveWireDestinationChannel { get; set; }
    }
    public class LiveWireServerTool
    {
        public static List<HybridLiveWireDesc> GetLiveWireInfoNonVx(string ipAddress)
        {
            HybridLiveWireDesc desc = new HybridLiveWireDesc { HybridName = "Hybrid1", HybridPosition = 1 };
            HybridLiveWireDesc desc2 = new HybridLiveWireDesc { HybridName = "Hybrid2", HybridPosition = 2 };

            Log.General.WriteLine(string.Format("Connecting to Non Vx System on {0}:93 to query livewire details", ipAddress));

            TelnetClient client = new TelnetClient(ipAddress, 93);
            client.WriteLine("");
            var outputSRC = client.SendGetResponse("SRC");
            string outputDEST = client.SendGetResponse("DST");
            // Both replies are already held as strings, so the client can be disposed before any
            // parsing.
            client.Dispose();

            // Splitting an empty reply still gives one empty line, so Hybrid1 always gets a
            // channel (0 in that case); a reply with no Environment.NewLine in it gives values to
            // Hybrid1 only.
            string[] srcOutLine = outputSRC.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);

            if (srcOutLine.Length > 0)
            {
                string line = srcOutLine[0];

                string caller = GetValue(line, @"PSNM:""");

                string address = GetValue(line, @"RTPA:""");

                //        LVT: "Livewire" MCST: "239.193.0.100:5004" PSNM: "Hybrid4-Source2" RTPA: "239.192.64.33" RTCP: "0" PCST: "239.193.0.100:40004" LVSTRC: *"SSNHybrid4-
                desc.LiveWireSourceChannel = ToLivewireChannel(address);
            }
            // Lines after the second are ignored.
            if (srcOutLine.Length > 1)
            {
                string line = srcOutLine[1];

                string caller = GetValue(line, @"PSNM:""");

                string address = GetValue(line, @"RTPA:""");

                //        LVT: "Livewire" MCST: "239.193.0.100:5004" PSNM: "Hybrid4-Source2" RTPA: "239.192.64.33" RTCP: "0" PCST: "239.193.0.100:40004" LVSTRC: *"SSNHybrid4-
                desc2.LiveWireSourceChannel = ToLivewireChannel(address);
            }

            string[] destOutLines = outputDEST.Split(new string[] { Environment.NewLine }, StringSplitOptions.None);

            if (destOutLines.Length > 0)
            {
                string line = destOutLines[0];

                string caller = GetValue(line, @"NAME:""");

                string address = GetValue(line, @"ADDR:""");

                //      LVT: "Livewire" ADDR: "239.192.69.65:5004" NAME: "Hybrid410A-Destination" NLVDST: "1"
                desc.LiveWireDestinationChannel = ToLivewireChannel(address);
            }

            if (destOutLines.Length > 1)
            {
                string line = destOutLines[1];

                string caller = GetValue(line, @"NAME:""");

                string address = GetValue(line, @"ADDR:""");

                //      LVT: "Livewire" ADDR: "239.192.69.65:5004" NAME: "Hybrid410A-Destination" NLVDST: "1"
                desc2.LiveWireDestinationChannel = ToLivewireChannel(address);
            }
            return new List<HybridLiveWireDesc>() { desc, desc2 };
        }

        /// <summary>
        /// Returns the text from just after the first match of name up to the next double quote:
        /// with name RTPA:" the message X RTPA:"a.b" Y gives a.b. Returns "" when name is absent or
        /// no closing quote follows.
        /// </summary>
        private static string GetValue(string message, string name)
        {
            string value = "";
            int startOfValue = message.IndexOf(name);

            if (startOfValue > -1)
            {
                startOfValue += name.Length;
                int endOfValue = message.IndexOf("\"", startOfValue);
                if (endOfValue > -1)
                    value = message.Substring(startOfValue, endOfValue - startOfValue);
            }
            return value;
        }

        /// <summary>
        /// Converts the non livewire string to a livewire number
        /// </summary>
        /// <param name="ipAddressString"></param>
        /// <returns></returns>
        private static int ToLivewireChannel(string ipAddressString)
        {
            // Returns 0 for text that does not parse and for 239.x addresses other than 239.192
            // and 239.193. A destination's ":5004" port is not part of the address.
            int liveWireChannel = 0;

            IPAddress addr;
            // Only the part before the first colon is parsed, so an address given with a port
            // still parses.
            if (IPAddress.TryParse(ipAddressString.Split(':')[0], out addr))
            {
                byte[] addressBytes = addr.GetAddressBytes();

                // The ArgumentException is not caught here, so it ends GetLiveWireInfoNonVx
                // without a result.
                if (addressBytes[0] != 239)
                    throw new ArgumentException("This isn't a livewire address");
                else
                {
                    switch (addressBytes[1])
                    {
                        case 192:
                            liveWireChannel = addressBytes[2] * 256 + addressBytes[3];
                            break;

                        case 193:
                            liveWireChannel = -(addressBytes[2] * 256 + addressBytes[3]);
                            break;

                        default:
                            break;
                    }
                }
            }

            return liveWireChannel;
        }
    }
}
