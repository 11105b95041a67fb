/*
 * Holds dialing settings for a region and reports whether any of them is set.
 */
namespace XScreenCloud.DTO
{
    public class RegionalInfoDTO
    {
        public string WindowsRegionCode
        {
            get;
            set;
        }

        public string InternationalCode
        {
            get;
            set;
        }

        public string CountryCode
        {
            get;
            set;
        }

        public string LongDistanceCode
        {
            get;
            set;
        }

        public int MinimumLookupLength
        {
            get;
            set;
        }

        public string AreaCode
        {
            get;
            set;
        }

        public bool HasValues()
        {
            // The null-conditional makes a null string compare as false, so null and empty both
            // count as unset; MinimumLookupLength counts only when above zero, so 0 or -3 do not.
            if ((WindowsRegionCode?.Length > 0) || 
                (InternationalCode?.Length > 0) || 
                (CountryCode?.Length > 0) || 
                (LongDistanceCode?.Length > 0) ||
                (AreaCode?.Length > 0) ||
                MinimumLookupLength > 0)
            {
                return true;
            }
            return false;
        }

        public RegionalInfoDTO()
        {
        }
    }
}
