/*
 * Groups three releases: the client's current version, the latest and the system release, each
 * with an ID, version text, URL and numeric state.
 */
using System;

namespace XScreenCloud.DTO
{
    public class ReleaseInfoDTO
    {
        public ReleaseDTO CurrentClientVersion { get; set; }
        public ReleaseDTO LatestRelease { get; set; }
        public ReleaseDTO SystemRelease { get; set; }
    }

    public class ReleaseDTO
    {
        public int? ReleaseID { get; set; }
        public string Version { get; set; }
        public string URL { get; set; }
        public int State { get; set; }

        public System.Version GetVersion()
        {
            System.Version version = new System.Version();
            // TryParse replaces version with null when the text is null or malformed, so callers
            // can get null; "2.1.5" gives 2.1.5.
            System.Version.TryParse(Version, out version);
            return version;
        }
    }
}
