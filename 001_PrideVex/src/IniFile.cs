/*
 * Reads and writes settings in INI files. Most calls go through the Windows profile-string API,
 * with typed overloads wrapping the string reader and writer; the W variants parse the file
 * themselves as UTF-8 text, from a path or an open stream.
 */
using System;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Globalization;

namespace PrideVex
{
    /// <summary>
    /// Create a New INI file to store or load data
    /// </summary>
    public sealed class IniFile
    {
        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string lpApplicationName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);

        [DllImport("kernel32")]
        private static extern int WritePrivateProfileString(string lpApplicationName, string lpKeyName, string lpstring, string lpFileName);

        /// <summary>
        /// The default is passed through as text so a missing key yields it, but a value that does
        /// not parse as an integer gives 0, not the default.
        /// </summary>
        public static int GetIniSetting(string iniFile, string section, string key, int defaultValue)
        {
            int result;

            int.TryParse(GetIniSetting(iniFile, section, key, defaultValue.ToString(CultureInfo.InvariantCulture)), out result);

            return result;
        }

        public static float GetIniSetting(string iniFile, string section, string key, float defaultValue)
        {
            float result;
            // Parsing with the invariant culture and thousands separators accepts "1,234.5" as
            // 1234.5 whatever the machine's regional settings.
            float.TryParse(GetIniSetting(iniFile, section, key, defaultValue.ToString(CultureInfo.InvariantCulture)), NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out result);

            return result;
        }

        public static string GetIniSetting(string iniFile, string section, string key, string defaultValue = "")
        {
            var builder = new StringBuilder(255);

            // The API returns how many characters it copied; zero, from an empty value or from an
            // empty default for a missing key, gives an empty string, and longer values are cut to
            // fit the 255-character buffer.
            var result = GetPrivateProfileString(section, key, defaultValue, builder, 255, iniFile);
            if (result != 0)
            {
                return builder.ToString();
            }
            return string.Empty;
        }

        public static string GetIniSettingW(string pInifFile, string pSection, string pKey, string pDefault = "")
        {
            using (var fileStream = new FileStream(pInifFile, FileMode.Open, FileAccess.Read))
            {
                return GetIniSettingW(fileStream, pSection, pKey, pDefault);
            }
        }

        /// <summary>
        /// Case is ignored by upper-casing section, key and each line; only the first matching
        /// section is searched, up to the next line starting with "[", and the key ends at the
        /// first "=", so values may themselves contain "=".
        /// </summary>
        public static string GetIniSettingW(Stream stream, string pSection, string pKey, string pDefault = "")
        {
            StreamReader stmFile = new StreamReader(stream, new UTF8Encoding());
            pSection = pSection.ToUpper();
            pKey = pKey.ToUpper();
            var pSectionFound = false;
            // Peek returns -1 at the end of the stream, which ends the loop; empty lines are
            // skipped before any trimming.
            while (stmFile.Peek() > 0)
            {
                var strData = stmFile.ReadLine();
                if (null == strData || 0 == strData.Length)
                    continue;

                strData = strData.Trim();
                // ReSharper disable ConvertIfStatementToConditionalTernaryExpression
                if (pSectionFound)
                {
                    if (strData.StartsWith("[", StringComparison.Ordinal)) // new section but not correct one...key must not exist
                        break;
                    if (strData.IndexOf("=", System.StringComparison.Ordinal) > -1 &&
                        strData.Substring(0, strData.IndexOf("=", System.StringComparison.Ordinal)).Trim().ToUpper() == pKey)
                        return strData.Substring(strData.IndexOf("=", System.StringComparison.Ordinal) + 1).Trim();
                }
                else if (strData.ToUpper() == "[" + pSection + "]")
                    pSectionFound = true;
                // ReSharper restore ConvertIfStatementToConditionalTernaryExpression

            }
            return pDefault;
        }

        public static bool SaveIniSetting(string pIniFile, string pSection, string pKey, string pValue)
        {
            var result = WritePrivateProfileString(pSection, pKey, pValue, pIniFile);
            return (result != 0);
        }

        public static bool SaveIniSetting(string pIniFile, string pSection, string pKey, float pValue)
        {
            // Writes the float with the invariant culture so the float overload of GetIniSetting
            // reads it back the same way on any locale.
            var result = WritePrivateProfileString(pSection, pKey, pValue.ToString(CultureInfo.InvariantCulture), pIniFile);
            
            return (result != 0);
        }

        /// <summary>
        /// Expects "red,green,blue" as in "255,128,0"; a missing or empty value gives Color.Empty,
        /// while fewer than three parts, non-numeric parts or numbers outside 0 to 255 make it
        /// throw.
        /// </summary>
        public static Color GetIniSettingRgb(string pIniFile, string pSection, string pKey)
        {
            Color returnValue;
            var temp = GetIniSetting(pIniFile, pSection, pKey, "");
            if (string.IsNullOrEmpty(temp))
            {
                returnValue = Color.Empty;
            }
            else
            {
                var colorComponents = temp.Split(new[] { ',' }, 3);
                returnValue = Color.FromArgb(Convert.ToInt32(colorComponents[0]), Convert.ToInt32(colorComponents[1]), Convert.ToInt32(colorComponents[2]));
            }
            return returnValue;
        }
    }
}
