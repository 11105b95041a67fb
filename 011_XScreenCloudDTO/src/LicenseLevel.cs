/*
 * Lists license tiers: None is -1, then Lite, Trial and Full are 0, 1 and 2.
 */
using System.Security.Cryptography;

namespace XScreenCloud.DTO
{
    public enum LicenseLevel
    {
        None = -1,
        Lite,
        Trial,
        Full
    }  
}
