/*
 * Holds the dialling codes used to turn a typed phone number into a full or international one. The
 * codes are seeded from a ConfigModel and written back to it. IsConfigured checks that all four
 * codes are present and all-digit. GetFullNumber adds the area code according to per-country
 * rules, and InternationalNumber swaps in or prepends the country code. GetDTO and SetDTO move the
 * same five values to and from the cloud DTO. SetDTO changes state and calls SaveLocally only when
 * at least one value differs, and SaveLocally is the only method that writes the properties back
 * into the config.
 */
using System;
using System.Linq;
using VelroTo.Common;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class RegionalInfoModel
    {
        /// <summary>
        /// Kept so SaveLocally can write changes back into the same config object that supplied the
        /// starting values.
        /// </summary>
        ConfigModel _config;

        public string InternationalCode { get; set; }
        public string CountryCode { get; set; }
        public string LongDistanceCode { get; set; }
        public string AreaCode { get; set; }
        public int MinimumLookupLength { get; set; }

        /// <summary>
        /// Copies the values once; later edits to the properties reach the config only through
        /// SaveLocally.
        /// </summary>
        public RegionalInfoModel(ConfigModel config)
        {
            _config = config;

            InternationalCode = config.InternationalCode;
            CountryCode = config.CountryCode;
            LongDistanceCode = config.LongDistanceCode;
            AreaCode = config.AreaCode;
            MinimumLookupLength = config.MinimumLookUpLength;
        }

        /// <summary>
        /// Returns true only when all four codes are non-blank and made of digits alone;
        /// MinimumLookupLength is not checked. A non-empty windowsRegionCode adds the
        /// OldDefaultCheck test, while the empty default skips it.
        /// </summary>
        public bool IsConfigured(string windowsRegionCode = "")
        {
            if (!String.IsNullOrWhiteSpace(InternationalCode) &&
                !String.IsNullOrWhiteSpace(CountryCode) &&
                !String.IsNullOrWhiteSpace(LongDistanceCode) &&
                !String.IsNullOrWhiteSpace(AreaCode))
            {
                // Each digit check runs only after the blank checks pass, so ToCharArray never
                // sees a null here; a value such as '+44' fails because '+' is not a digit.
                if (!InternationalCode.ToCharArray().All(c => Char.IsDigit(c)))
                {
                    Log.General.WriteWarning($"International code '{InternationalCode}' is not a number.");
                    return false;
                }
                if (!CountryCode.ToCharArray().All(c => Char.IsDigit(c)))
                {
                    Log.General.WriteWarning($"Country code '{CountryCode}' is not a number.");
                    return false;
                }
                if (!LongDistanceCode.ToCharArray().All(c => Char.IsDigit(c)))
                {
                    Log.General.WriteWarning($"Long distance Code '{LongDistanceCode}' is not a number.");
                    return false;
                }
                if (!AreaCode.ToCharArray().All(c => Char.IsDigit(c)))
                {
                    Log.General.WriteWarning($"Area code '{AreaCode}' is not a number.");
                    return false;
                }

                if (windowsRegionCode.Length > 0)
                {
                    return OldDefaultCheck(windowsRegionCode);
                }
                return true;
            }

            // Reached when any of the four codes is null, empty or whitespace, before any digit
            // check runs.
            Log.General.WriteWarning("Regional settings have not been fully setup.");
            return false;
        }

        /// <summary>
        /// Rejects only one combination: area code 01444 with country code 44 when the region
        /// passed in is not GB. Every other pairing returns true, including those same codes with
        /// GB.
        /// </summary>
        private bool OldDefaultCheck(string twoLetterISO)
        {
            //HH defaults
            if (twoLetterISO.CompareTo("GB") == 0 && AreaCode.CompareTo("01444") == 0 && CountryCode.CompareTo("44") == 0)
                return true;  //these are all valid

            if (AreaCode.CompareTo("01444") == 0 && CountryCode.CompareTo("44") == 0 && twoLetterISO.CompareTo("GB") != 0)
            {
                Log.General.WriteWarning("Using old HH defaults outside of UK, do not automatically save to server. Prompt user for correct settings.");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Numbers already starting with the international or long-distance prefix are returned
        /// unchanged; otherwise CountryCode picks the rule. Example with CountryCode 1 and AreaCode
        /// 212: '5551234' has 7 digits, fewer than 10, so '2125551234' is returned.
        /// </summary>
        public string GetFullNumber(string number)
        {
            if (string.IsNullOrEmpty(number))
            {
                return number; //nothing I can do
            }

            if (number.StartsWith(InternationalCode)) //dialling internationally - return as is... 
            {
                return number;
            }
            else if (!string.IsNullOrEmpty(LongDistanceCode) && number.StartsWith(LongDistanceCode)) //long distance call already, return as is. 
            {
                return number;
            }
            else
            {
                switch (CountryCode)
                {
                    case "1":// United States - phone numbers have NPA as a prefix, no exception to this.
                        // Only the length is tested, so a number of 10 or more digits is returned
                        // unchanged even if it has no area code.
                        if (number.Length < 10) //less than 10 digits then it's missing the NPA part
                        {
                            return AreaCode + number;
                        }
                        break;
                    case "44":// UK - phone numbers have additional complexity so split of excluded first.
                        // Numbers beginning 118 skip every branch and reach the final return
                        // unchanged.
                        if (!number.StartsWith("118"))// 118 numbers, return as is - assume they dial there own 
                        {
                            // The length tests run before the leading-zero test, so a short number
                            // such as 999 is never given an area code.
                            if (number.Length <= 4)
                            {
                                return number;//short numbers (3 or 4) like fire, police return as is
                            }
                            else if (number.Length <= 5 && number.StartsWith("1"))// for example: special 5 digit uk hospital
                            {
                                return number;
                            }
                            else if (!number.StartsWith("0")) //not a special number but doesn't start 0? 
                            {
                                // Example with AreaCode 01444: '123456' does not start with 01444,
                                // so '01444123456' is returned. Numbers starting with 0 never
                                // reach this test.
                                if (!number.StartsWith(AreaCode))//n umber doesn't have the area code on it, add it. 
                                {
                                    return AreaCode + number;
                                }
                                //has the area code, return as is.
                            }
                            //else local number... just return as is. 
                        }

                        break;
                    default:
                        // For any other country code, numbers of six or more digits get the area
                        // code prepended and shorter ones are returned unchanged.
                        if (number.Length >= 6) //International default - this is just a guess, we may need to adjust in future. 
                        {
                            return AreaCode + number;
                        }
                        break;
                }
            }

            return number;
        }

        /// <summary>
        /// Transforms a UK or US number to international. 
        /// </summary>
        /// <param name="number">Number to transform</param>
        /// <returns></returns>
        public string InternationalNumber(string number)
        {
            // Checks run in order: international prefix, then country code, then long-distance
            // code; otherwise the country code is prepended. Example with InternationalCode 00,
            // CountryCode 44 and LongDistanceCode 0: '01444123456' loses its leading 0 and becomes
            // '441444123456', while '441444123456' already starts with 44 and is returned
            // unchanged.
            if (number.StartsWith(InternationalCode))
            {
                return number;
            }
            else if (number.StartsWith(CountryCode))
            {
                return number;
            }
            else if (number.StartsWith(LongDistanceCode))
            {
                //Zap 0 and replace with 44
                number = CountryCode + number.Substring(LongDistanceCode.Length);
                Log.General.WriteLine($"Stripping long distance prefix {LongDistanceCode} and replacing with country code {CountryCode}. Will look up location for {number}");
            }
            else
            {
                Log.General.WriteLine($"Adding country code {CountryCode} to number {number}. Will look up location for {CountryCode + number}");
                number = CountryCode + number;
            }
            return number;
        }

        /// <summary>
        /// Copies the current property values rather than the config values, so unsaved edits are
        /// included.
        /// </summary>
        public RegionalInfoDTO GetDTO()
        {
            RegionalInfoDTO dto = new RegionalInfoDTO()
            {
                InternationalCode = InternationalCode,
                CountryCode = CountryCode,
                AreaCode = AreaCode,
                LongDistanceCode = LongDistanceCode,
                MinimumLookupLength = MinimumLookupLength
            };
            return dto;
        }

        /// <summary>
        /// Compares all five values with the current properties. On any difference it replaces all
        /// five and saves them into the config; when everything matches, nothing is written or
        /// logged.
        /// </summary>
        public void SetDTO(RegionalInfoDTO cloudSettings)
        {
            if (cloudSettings.InternationalCode.CompareTo(InternationalCode) != 0 ||
                cloudSettings.CountryCode.CompareTo(CountryCode) != 0 ||
                cloudSettings.LongDistanceCode.CompareTo(LongDistanceCode) != 0 ||
                cloudSettings.AreaCode.CompareTo(AreaCode) != 0 ||
                cloudSettings.MinimumLookupLength.CompareTo(MinimumLookupLength) != 0)
            {
                Log.General.WriteLine("Updating local regional settings with server data");
                InternationalCode = cloudSettings.InternationalCode;
                CountryCode = cloudSettings.CountryCode;
                LongDistanceCode = cloudSettings.LongDistanceCode;
                AreaCode = cloudSettings.AreaCode;
                MinimumLookupLength = cloudSettings.MinimumLookupLength;

                SaveLocally();
            }
        }

        /// <summary>
        /// Writes the five current values into the ConfigModel passed to the constructor.
        /// </summary>
        public void SaveLocally()
        {
            _config.InternationalCode = InternationalCode;
            _config.CountryCode = CountryCode;
            _config.LongDistanceCode = LongDistanceCode;
            _config.AreaCode = AreaCode;
            _config.MinimumLookUpLength = MinimumLookupLength;
        }

    }
}
