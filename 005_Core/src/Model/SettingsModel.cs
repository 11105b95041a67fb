/*
 * Builds the user-facing settings from ConfigModel at construction and adds what can only be found
 * on this machine: the network card and MAC used to reach the phone system, the MACs of the other
 * cards, and the installed sound inputs and outputs. PhoneSystemIP is parsed before
 * ManageNetworkDetails so that card selection can use the subnet match. Save writes the editable
 * values back to the config, while UpdateUSBHeadset and BlankIPAddress each write one value
 * straight away.
 */
using System;
using System.Net;
using Core.Tools;
using VelroTo.Common;
using System.Collections.Generic;
using XScreenCloud.DTO;
using System.Net.NetworkInformation;
using System.Linq;

namespace Core.Model
{
    public class SettingsModel
    {
        //Settings
        ConfigModel _Config;

        public string Chatname { get; set; }
        public bool EnableUSBHeadset { get; set; }
        public string SoundCardIn { get; set; }
        public string SoundCardOut { get; set; }
        public string AccountEmail { get; set; }
        public bool TwentyFourHourClock { get; set; }
        public bool AutoRecord { get; set; }
        public string RecordingFolder { get; set; }
        public string SecureToken { get; set; }

        public string ClientMac { get; set; }
        /// <summary>
        /// Filled once, from the entries whose address differs from MyIPAddress, with any dashes
        /// removed. A card with several IPv4 addresses can appear more than once, and the chosen
        /// card itself can appear if it has a second address.
        /// </summary>
        public List<string> OtherClientMacs = new List<string>();

        public IPAddress MyIPAddress { get; set; }
        public IPAddress PhoneSystemIP { get; set; }
        /// <summary>
        /// Holds the raw config string, separate from MyIPAddress. Save writes it back, and
        /// WhatsMyNetworkCard reads the config copy on the next construction.
        /// </summary>
        public string LocalIPAddress { get; set; }

        public List<string> SoundCardInputs { get; set; }
        public List<string> SoundCardOutputs { get; set; }

        /// <summary>
        /// Loads the settings from the config
        /// </summary>
        public SettingsModel()
        {
            _Config = new ConfigModel();
            Chatname = _Config.Chatname;
            EnableUSBHeadset = _Config.EnableUSBHeadset;
            IPAddress ip;
            // If the stored address does not parse, PhoneSystemIP stays null and card selection
            // cannot use the subnet match.
            if (IPAddress.TryParse(_Config.VxIPAddress, out ip))
            {
                PhoneSystemIP = ip;
            }
            ManageNetworkDetails();
            AccountEmail = _Config.EmailAddress;
            SecureToken = _Config.SecureToken;
            TwentyFourHourClock = _Config.TwentyFourHourClock;
            AutoRecord = _Config.AutomaticRecording;
            RecordingFolder = _Config.RecordingFolder;
            GetSoundInputOutputs();
        }

        /// <summary>
        /// Chooses a card, then records its address and MAC. When no card is chosen, MyIPAddress
        /// and ClientMac stay null and OtherClientMacs stays empty.
        /// </summary>
        private void ManageNetworkDetails()
        {
            List<NetworkCardInfo> nicList = GetAvailableNetworkIPs();
            var myNetworkCard = WhatsMyNetworkCard(nicList);
            if (myNetworkCard.NIC != null)
            {
                MyIPAddress = myNetworkCard.Address;
                ClientMac = myNetworkCard.NIC.GetPhysicalAddress().ToString();
                foreach (var nic in nicList)
                {
                    if (nic.Address.ToString().CompareTo(MyIPAddress.ToString()) != 0)
                    {
                        OtherClientMacs.Add(nic.NIC.GetPhysicalAddress().ToString().Replace("-", ""));
                    }
                }
            }
            else
            {
                Log.General.WriteError("No network card selected. Cannot communicate with cloud.");
            }

            LocalIPAddress = _Config.LocalIPAddress;
        }

        /// <summary>
        /// Does not write EnableUSBHeadset, which UpdateUSBHeadset saves at once, nor SecureToken.
        /// </summary>
        public void Save()
        {
            _Config.Chatname = Chatname;
            _Config.SoundCardIn = SoundCardIn;
            _Config.SoundCardOut = SoundCardOut;
            // An unset PhoneSystemIP is saved as an empty string.
            _Config.VxIPAddress = PhoneSystemIP?.ToString() ?? "";
            _Config.EmailAddress = AccountEmail;
            _Config.TwentyFourHourClock = TwentyFourHourClock;
            _Config.LocalIPAddress = LocalIPAddress;
            _Config.AutomaticRecording = AutoRecord;
            _Config.RecordingFolder = RecordingFolder;
        }

        public void UpdateUSBHeadset(bool newValue)
        {
            EnableUSBHeadset = newValue;
            _Config.EnableUSBHeadset = newValue;
        }

        private NetworkCardInfo WhatsMyNetworkCard(List<NetworkCardInfo> nicList)
        {
            NetworkCardInfo myNetworkCard = new NetworkCardInfo();
            //first see if we have a local config set.
            IPAddress configIP = null;
            // An empty setting skips the warning. Either way, a missing or unparsable value leaves
            // configIP null, so only the automatic choice runs.
            if (!string.IsNullOrEmpty(_Config.LocalIPAddress) && !IPAddress.TryParse(_Config.LocalIPAddress, out configIP))
            {
                Log.General.WriteWarning($"Local IPAddress {_Config.LocalIPAddress} is not a valid IP, ignoring setting.");
            }

            if (configIP != null)
            {
                // Matches by the address's string form. A match skips every automatic rule below,
                // and no match falls through to them.
                var found = nicList.FirstOrDefault(nic => nic.Address.ToString().CompareTo(configIP.ToString()) == 0);
                if (found != null)
                {
                    myNetworkCard = found;
                    Log.General.WriteLine($"Using Local IPAddress {myNetworkCard.Address} from network card name {myNetworkCard.NIC.Name} desc {myNetworkCard.NIC.Description} with MAC: {myNetworkCard.NIC.GetPhysicalAddress()} as specified in config to communicate with Brabevex System.");
                }
                else
                {
                    Log.General.WriteWarning($"Local IPAddress {_Config.LocalIPAddress}  as specified in config is not present on this computer. Ignoring setting.");
                }
            }

            if (myNetworkCard.NIC == null)
            {
                if (nicList.Count == 0)
                {
                    Log.General.WriteWarning("No available IP addresses found, please check your network card settings.");
                }
                else if (nicList.Count == 1)
                {
                    myNetworkCard = nicList.First();
                    Log.General.WriteLine($"Using IPAddress {myNetworkCard.Address} from Network card {myNetworkCard.NIC.Name} desc: {myNetworkCard.NIC.Description} with MAC: {myNetworkCard.NIC.GetPhysicalAddress()} to communicate with Brabevex System.");
                }
                else
                {
                    Log.General.WriteLine($"{nicList.Count} IP addresses found.");
                    foreach (var nic in nicList)
                    {
                        Log.General.WriteLine($"NIC: {nic.NIC.Name} Desc: {nic.NIC.Description} with IP: {nic.Address} and MAC: {nic.NIC.GetPhysicalAddress()}");
                    }
                    // Without a parsed PhoneSystemIP the subnet search is skipped and the first
                    // entry is used.
                    if (this.PhoneSystemIP != null)
                    {
                        //try and get which ip we should be listening on 
                        IPAddress mask = System.Net.IPAddress.Parse("255.255.255.0");// may be better to use the subnet of our computer... not sure how to get that right now.
                        foreach (NetworkCardInfo nic in nicList)
                        {
                            if (nic.Address.IsInSameSubnet(this.PhoneSystemIP, mask))
                            {
                                myNetworkCard = nic;
                                Log.General.WriteLine($"Automatically picked IPAddress {myNetworkCard.Address} from Network card {myNetworkCard.NIC.Name} and MAC {nic.NIC.GetPhysicalAddress()} to communicate with Brabevex System on {this.PhoneSystemIP} as it is within the range.");
                                break;
                            }
                        }
                    }

                    if (myNetworkCard.NIC == null)
                    {
                        //still no network card, default back to the first one.
                        myNetworkCard = nicList.First();
                        Log.General.WriteWarning($"Could not automatically find an IP to communicate with Brabevex System on {this.PhoneSystemIP}. So picking the first {myNetworkCard.Address} from Network card {myNetworkCard.NIC.Name} to communicate with Brabevex System. You can override this in the settings. ");
                    }
                }
            }
            return myNetworkCard;
        }

        /// <summary>
        /// Lists one entry per IPv4 unicast address on each interface that is up and is neither
        /// tunnel nor loopback. A card with two IPv4 addresses gives two entries, IPv6 addresses
        /// are left out, and the order follows GetAllNetworkInterfaces.
        /// </summary>
        private List<NetworkCardInfo> GetAvailableNetworkIPs()
        {
            var nicList = new List<NetworkCardInfo>();

            foreach (NetworkInterface networkInterface in NetworkInterface.GetAllNetworkInterfaces())
            {
                if (networkInterface.OperationalStatus == OperationalStatus.Up &&
                    networkInterface.NetworkInterfaceType != NetworkInterfaceType.Tunnel &&
                    networkInterface.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                {//add the ip address, if it's available and we're not running in a loop back. 
                    foreach (var item in networkInterface.GetIPProperties().UnicastAddresses)
                    {
                        if (item.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                        {
                            nicList.Add(new NetworkCardInfo()
                            {
                                NIC = networkInterface,
                                Address = item.Address,
                            });
                        }
                    }
                }
            }
            return nicList;
        }

        /// <summary>
        /// For inputs and outputs alike, the configured name is matched against the installed
        /// devices after trimming both sides, and the device's own spelling is kept. An empty or
        /// unmatched setting leaves the property empty; an unmatched one is also logged along with
        /// the devices found.
        /// </summary>
        private void GetSoundInputOutputs()
        {
            SoundCard soundCard = new SoundCard();
            SoundCardInputs = soundCard.GetInputs();
            if (_Config.SoundCardIn.Length > 0)
            {
                var found = SoundCardInputs.FirstOrDefault(sound => sound.Trim() == _Config.SoundCardIn.Trim());
                // The condition is false both when nothing matched and when the match is an empty
                // string.
                if (found?.Length > 0)
                {
                    SoundCardIn = found;
                }
                else
                {
                    Log.General.WriteWarning("Soundcard input '{0}' was specified in the config but not found. Please reset using the settings page.", _Config.SoundCardIn);
                    Log.General.WriteVerbose("We found these soundcard inputs");
                    foreach (var snd in SoundCardInputs)
                    {
                        Log.General.WriteVerbose("'" + snd + "'");
                    }
                    SoundCardIn = "";
                }
            }
            else
            {
                SoundCardIn = "";
            }


            // Uses the same matching as the inputs above, this time against the output devices.
            SoundCardOutputs = soundCard.GetOutputs();
            if (_Config.SoundCardOut.Length > 0)
            {
                var found = SoundCardOutputs.FirstOrDefault(sound => sound.Trim() == _Config.SoundCardOut.Trim());
                if (found?.Length > 0)
                {
                    SoundCardOut = found;
                }
                else
                {
                    Log.General.WriteWarning("Soundcard output '{0}' was specified in the config but not found. Please reset using the settings page. ", _Config.SoundCardOut);
                    Log.General.WriteVerbose("We found these soundcard outputs");
                    foreach (var snd in SoundCardOutputs)
                    {
                        Log.General.WriteVerbose("'" + snd + "'");
                    }
                    SoundCardOut = "";
                }
            }
            else
            {
                SoundCardOut = "";
            }
        }

        /// <summary>
        /// Clears only the stored config value; PhoneSystemIP in this object keeps its address, so
        /// a later Save writes that address back.
        /// </summary>
        public void BlankIPAddress()
        {
            //blank it out, we probably had some sort of connection error.. so
            _Config.VxIPAddress = "";
        }
    }
}
