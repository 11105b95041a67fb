/*
 * Exposes application settings as properties backed by one INI file under the common application
 * data folder. Each getter reads its section and key through IniFile on every access, falling back
 * to a built-in default when the key is missing. Each setter writes straight back, so the object
 * caches no values. The constructor reads and rewrites a fixed set of keys so their current or
 * default values end up stored. ClientVersion comes from the entry assembly rather than the file.
 */
using Core.Cloud;
using System;
using System.IO;
using System.Reflection;

namespace Core.Model
{
    public class ConfigModel
    {
        /// <summary>
        /// Built from the static configFile, which is set before any instance field, so every
        /// instance reads and writes the same file.
        /// </summary>
        private IniFile iniSetting = new IniFile(configFile);

        /// <summary>
        /// Static initialisers run in text order, so this must stay above configFile, which is
        /// built from it; below it, Path.Combine would receive null and throw.
        /// </summary>
        private static string programDataFolder =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VelroTo","XScreen2");
        private static string configFile  = Path.Combine(programDataFolder, "xscreen2.ini");
        /// <summary>
        /// Same folder as programDataFolder plus Audio; it is the fallback for RecordingFolder when
        /// that key is missing.
        /// </summary>
        private string _defaultAudioFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),"VelroTo","XScreen2","Audio");

        public ConfigModel()
        {
            // Each self-assignment reads the value, or its default when the key is absent, and
            // writes it back, which stores defaults for missing keys. EmailAddress, SecureToken,
            // Server and SecureLicense are not in this list, so they stay unwritten until set.
            VxIPAddress = VxIPAddress;
            VxPort = VxPort;
            VxUsername = VxUsername;
            VxPassword = VxPassword;
            Chatname = Chatname;
            EnableUSBHeadset = EnableUSBHeadset;
            SoundCardIn = SoundCardIn;
            SoundCardOut = SoundCardOut;
            InternationalCode = InternationalCode;
            CountryCode = CountryCode;
            AreaCode = AreaCode;
            LongDistanceCode = LongDistanceCode;
            MinimumLookUpLength = MinimumLookUpLength;
            TwentyFourHourClock = TwentyFourHourClock;
            AutomaticRecording = AutomaticRecording;
            RecordingFolder = RecordingFolder;
            LocalIPAddress = LocalIPAddress;
        }

        public string VxIPAddress
        {
            get
            {
                return iniSetting.Read("brabevexSystem", "address", "0.0.0.0");
            }
            set
            {
                iniSetting.Write("brabevexSystem", "address", value);
            }
        }

        public int VxPort
        {
            get
            {
                int port;
                // A missing or non-numeric value such as "8o" yields 80.
                if (!int.TryParse(iniSetting.Read("brabevexSystem", "port", "80"), out port))
                {
                    port = 80; // default for brabevex VX
                }
                return port;
            }
            set
            {
                // Written as the integer's text, which the getter parses back.
                iniSetting.Write("brabevexSystem", "port", value);
            }
        }

        public string VxUsername
        {
            get
            {
                return iniSetting.Read("brabevexSystem", "username", "user");
            }
            set
            {
                iniSetting.Write("brabevexSystem", "username", value);
            }
        }

        public string VxPassword
        {
            get
            {
                return iniSetting.Read("brabevexSystem", "password", "");
            }
            set
            {
                iniSetting.Write("brabevexSystem", "password", value);
            }
        }

        public string Chatname
        {
            get
            {
                return iniSetting.Read("general", "chatname", "Producer");
            }
            set
            {
                iniSetting.Write("general", "chatname", value);
            }
        }

        public bool EnableUSBHeadset
        {
            get
            {
                // Uses the bool overload of Read, which also accepts 0 or 1; any other text gives
                // false.
                return iniSetting.Read("audio", "usbHeadsetEnabled", false);
            }
            set
            {
                iniSetting.Write("audio", "usbHeadsetEnabled", value);
            }
        }

        public string SoundCardIn
        {
            get
            {
                return iniSetting.Read("audio", "soundCardIn", "");
            }
            set
            {
                iniSetting.Write("audio", "soundCardIn", value);
            }
        }

        public string SoundCardOut
        {
            get
            {
                return iniSetting.Read("audio", "soundCardOut", "");
            }
            set
            {
                iniSetting.Write("audio", "soundCardOut", value);
            }
        }

        //locale

        public string InternationalCode
        {
            get
            {
                return iniSetting.Read("regional", "internationalCode", "00");
            }
            set
            {
                iniSetting.Write("regional", "internationalCode", value);
            }
        }

        public string CountryCode
        {
            get
            {
                return iniSetting.Read("regional", "countryCode", "");
            }
            set
            {
                iniSetting.Write("regional", "countryCode", value);
            }
        }

        public string AreaCode
        {
            get
            {
                return iniSetting.Read("regional", "areaCode", "");
            }
            set
            {
                iniSetting.Write("regional", "areaCode", value);
            }
        }

        public string LongDistanceCode
        {
            get
            {
                return iniSetting.Read("regional", "longDistanceCode", "");
            }
            set
            {
                iniSetting.Write("regional", "longDistanceCode", value);
            }
        }

        public int MinimumLookUpLength
        {
            get
            {
                // The int overload of Read passes "false" as its fallback text, so a missing key
                // fails to parse and 5 is returned; a non-numeric value also gives 5.
                return iniSetting.Read("regional", "minimumLookUpLength", 5);
            }
            set
            {
                iniSetting.Write("regional", "minimumLookUpLength", value);
            }
        }

        //server connection

        public string EmailAddress
        {
            get
            {
                return iniSetting.Read("account", "EmailAddress", "");
            }
            set
            {
                iniSetting.Write("account", "EmailAddress", value);
            }
        }

        public string SecureToken
        {
            get
            {
                // Read keeps at most 254 characters, so a longer stored token comes back
                // shortened.
                return iniSetting.Read("account", "SecureToken", "");
            }
            set
            {
                iniSetting.Write("account", "SecureToken", value);
            }
        }

        public ServerType Server
        {
            get
            {
                ServerType type;
                // The stored text is upper-cased before parsing, so "live" matches LIVE;
                // unparseable text falls back to LIVE. The setter writes the enum name, which
                // reads back unchanged.
                if (!Enum.TryParse(iniSetting.Read("account", "server", "LIVE").ToUpper(), out type))
                {
                    type = ServerType.LIVE;
                }
                return type;
            }
            set
            {
                iniSetting.Write("account", "server", value.ToString());
            }
        }

        public string SecureLicense
        {
            get
            {
                return iniSetting.Read("account", "SecureLicense", "");
            }
            set
            {
                iniSetting.Write("account", "SecureLicense", value);
            }
        }

        public Version ClientVersion
        {
            get
            {
                // Comes from the running program's assembly metadata, not from the INI file, and
                // has no setter.
                return Assembly.GetEntryAssembly().GetName().Version;
            }
        }

        public bool TwentyFourHourClock
        {
            get
            {
                return iniSetting.Read("general", "TwentyFourHourClock", false);
            }
            set
            {
                iniSetting.Write("general", "TwentyFourHourClock", value);
            }
        }

        public Version VersionOverride
        {
            get
            {
                Version version = null;
                string test = iniSetting.Read("testing", "VersionOverride", "");
                // An empty value gives null, and text that Version.TryParse rejects, such as
                // "1.x", also leaves version null.
                if(test.Length > 0 )
                {
                    Version.TryParse(test, out version);
                }
                return version;
            }

        }

        public string LocalIPAddress
        {
            get
            {
                return iniSetting.Read("brabevexSystem", "LocalIPAddress", "");
            }
            set
            {
                iniSetting.Write("brabevexSystem", "LocalIPAddress", value);
            }
        }

        public Boolean AutomaticRecording
        {
            get
            {
                return iniSetting.Read("audio", "AutoRecord", false);
            }
            set
            {
                iniSetting.Write("audio", "AutoRecord", value);
            }
        }

        public string RecordingFolder
        {
            get
            {
                // The default is ProgramData\VelroTo\XScreen2\Audio, which is the same root as the
                // INI file.
                return iniSetting.Read("audio", "RecordingFolder", _defaultAudioFolder);
            }
            set
            {
                iniSetting.Write("audio", "RecordingFolder", value);
            }
        }



    }
}
