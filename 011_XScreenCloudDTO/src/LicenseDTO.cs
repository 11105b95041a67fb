using System;

namespace XScreenCloud.DTO
{
    /// <summary>
    /// A licence as LicensingTool reads and writes it: level, expiry and the unit's MAC.
    /// </summary>
    public class LicenseDTO
    {
        public LicenseLevel Type { get; set; }

        public DateTime? Expiry { get; set; }

        public string BrabevexMac { get; set; }
    }
}
