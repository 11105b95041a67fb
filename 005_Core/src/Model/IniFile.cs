using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Core.Model
{
    /// <summary>
    /// This is a thin wrapper over the profile-string functions. Every call opens the file at path,
    /// and values longer than 254 characters are cut short on reading.
    /// </summary>
    public class IniFile
    {
        public string path;

        // Managed stand-ins for kernel32's profile-string functions, which Mono does not have,
        // with the same signatures; the file work is done by 006's managed INI code.
        private static long WritePrivateProfileString(string section, string key, string val, string filePath)
        {
            return VelroTo.Common.Settings.IniFile.SaveIniSetting(filePath, section, key, val) ? 1 : 0;
        }

        private static int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath)
        {
            string value = VelroTo.Common.Settings.IniFile.GetIniSetting(filePath, section, key, def);
            if (value.Length > size - 1) value = value.Substring(0, size - 1);
            retVal.Clear().Append(value);
            return value.Length;
        }

        public IniFile(string iniFilePath)
        {
            path = iniFilePath;
        }

        public void Write(string Section, string Key, string Value)
        {
            WritePrivateProfileString(Section, Key, Value, path);
        }

        public void Write(string Section, string Key, int Value)
        {
            WritePrivateProfileString(Section, Key, Value.ToString(), path);
        }

        public void Write(string section, string key, bool value)
        {
            WritePrivateProfileString(section, key, value.ToString(), path);
        }

        /// <summary>
        /// The buffer holds 255 characters, including the terminator, so a longer stored value
        /// comes back truncated.
        /// </summary>
        public string Read(string Section, string Key, string defaultValue = "")
        {
            StringBuilder retVal = new StringBuilder(255);
            GetPrivateProfileString(Section, Key, defaultValue, retVal, 255, path);
            return retVal.ToString();
        }

        public Boolean Read(string Section, string Key, Boolean defaultValue = false)
        {
            Boolean retVal = defaultValue;
            StringBuilder sb = new StringBuilder(255);
            // A missing key yields the default's text, so a missing key reads as the default.
            // The default is also returned when the stored text is neither a bool nor 0 or 1.
            GetPrivateProfileString(Section, Key, defaultValue.ToString(), sb, 255, path);
            Boolean result;
            if (Boolean.TryParse(sb.ToString(), out result))
            {
                retVal = result;
            }
            else
            {
                int intResult;
                // Besides True and False, only 0 and 1 are accepted. Values such as 2 keep the
                // default.
                if (int.TryParse(sb.ToString(), out intResult))
                {
                    if (intResult == 0)
                    {
                        retVal = false;
                    }
                    else if (intResult == 1)
                    {
                        retVal = true;
                    }
                }
            }
            return retVal;
        }

        public int Read(string Section, string Key, int defaultValue = 0)
        {
            int retVal = defaultValue;
            StringBuilder sb = new StringBuilder(255);
            // A missing key yields "false", which fails to parse, so the default is returned for
            // both missing and non-numeric values.
            GetPrivateProfileString(Section, Key, "false", sb, 255, path);
            int result;
            if (int.TryParse(sb.ToString(), out result))
            {
                retVal = result;
            }

            return retVal;
        }
    }
}
