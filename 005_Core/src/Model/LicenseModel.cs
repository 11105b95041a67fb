/*
 * Holds a license type, optional expiry and the license string. The default constructor sets type
 * None with no expiry, and the DTO constructor casts the DTO's type to LicenseType.
 */
using System;
using XScreenCloud.DTO;

namespace Core.Model
{
    public class LicenseModel
    {
        public LicenseType Type { get; set; }

        public DateTime? Expiry { get; set; }

        public string SecureLicense { get; set; }

        public LicenseModel()
        {
            Type = LicenseType.None;
        }

        public LicenseModel(LicenseDTO dto, string secureLicense)
        {
            Type = (LicenseType)dto.Type;
            Expiry = dto.Expiry;
            SecureLicense = secureLicense;
        }
    }
}
