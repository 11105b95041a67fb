/*
 * Normalises dialled numbers against four dialling prefixes set by the constructor. GetFullNumber
 * expands local numbers by prepending the area code, with the rule chosen by country code, while
 * InternationalNumber swaps a long-distance prefix for the country code. Both return a number that
 * already starts with the international code unchanged.
 */
namespace Core.Tools
{
    public class PhoneNumber
    {
        public string InternationCode
        {
            get; set;
        }  
  
  
        public string CountryCode
        {
            get;set;
        }

        public string LongDistanceCode
        {
            get; set;
        }
        public string AreaCode
        {
            get;set;
        }



        public PhoneNumber(string internationalCode, string countryCode, string longDistanceCode, string areaCode)
        {
            InternationCode = internationalCode;
            CountryCode = countryCode;
            LongDistanceCode = longDistanceCode;
            AreaCode = areaCode;
        }

        /// <summary>
        /// Numbers already carrying the international or long-distance prefix come back as given;
        /// otherwise the country code picks the rule, so with CountryCode "1" and AreaCode "212",
        /// the 7-digit "5551234" becomes "2125551234".
        /// </summary>
        public string GetFullNumber(string number)
        {
            if(string.IsNullOrEmpty(number)) { return number;}
            if (number.StartsWith(InternationCode)) {
                return number;
            }
            
            if(!string.IsNullOrEmpty(LongDistanceCode) && number.StartsWith(LongDistanceCode)) {
                return number;
            }
            switch(CountryCode) {
                case "1": //north america
                    if(number.Length < 10) {
                        return AreaCode + number;
                    }
                    return number;
                case "44":
                    if(number.StartsWith("118")) {
                        return number;
                    }
                    break;
                default:
                    if(number.Length < 6) {
                        return number;
                    }
                    return AreaCode + number;

            }


            // Only country code "44" reaches these checks, since the other switch branches return;
            // short codes and numbers starting with "0" or the area code stay unchanged.
            if(number.Length <= 4) {
                return number;
            } else if(number.Length <= 5 && number.StartsWith("1")) { //voicemail extension in north america
                return number;
            } else if(number.StartsWith("0")) {
                return number;
            } else if(number.StartsWith(AreaCode)) {
                return number;
            } else {
                return AreaCode + number;
            }
        }

        public string InternationalNumber(string number)
        {
            if (number.StartsWith(InternationCode))
            {

                return number;
            }
            else if (number.StartsWith(CountryCode))
            {
                return number;
            }
            else if (LongDistanceCode != null && number.StartsWith(LongDistanceCode))
            {
                // With CountryCode "44" and LongDistanceCode "0", "02071234567" drops its "0" and
                // becomes "442071234567".
                number = CountryCode + number.Substring(LongDistanceCode.Length);
                return number;
            }

            // When no prefix matches, a warning is logged and the number is returned unchanged.
            VelroTo.Common.Log.General.WriteWarning("Could not internationise number {0}", number);
            return number;
        }
    }

}
