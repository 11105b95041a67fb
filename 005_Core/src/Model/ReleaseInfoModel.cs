using System;

namespace Core.Model
{
    /// <summary>
    /// Judges the running client against the server's latest release for this client and against
    /// the minimum system release.
    /// </summary>
    public class ReleaseInfoModel
    {
        public ReleaseModel CurrentClientVersion { get; set; }//client
        public ReleaseModel LatestRelease { get; set; } //cloud version for current client version - for checking if we're up to date. 
        public ReleaseModel SystemRelease { get; set; } //Display/system version - for checking if we can run with the current client. 

        public bool UpgradeAvailable { get; set; }
        public bool CurrentVersionOkay { get; set; }
        public bool SystemVersionOkay { get; set; }
        public bool LatestVersionOkay { get; set; }

        public ReleaseInfoModel(XScreenCloud.DTO.ReleaseInfoDTO infoDTO)
        {
            CurrentClientVersion = new ReleaseModel(infoDTO.CurrentClientVersion);
            LatestRelease = new ReleaseModel(infoDTO.LatestRelease);
            SystemRelease = new ReleaseModel(infoDTO.SystemRelease);
            ProcessReleases();
        }

        private void ProcessReleases()
        {
            // Only the Current and Old states count as acceptable for the running version; any
            // other state fails.
            CurrentVersionOkay = (CurrentClientVersion.State == ReleaseState.Current || CurrentClientVersion.State == ReleaseState.Old);

            // A null ReleaseID means no system release was given (see ReleaseModel), so any client
            // version passes.
            if (SystemRelease.ReleaseID != null)
                SystemVersionOkay = CurrentClientVersion.Version >= SystemRelease.Version;
            else
                SystemVersionOkay = true;//no new version specified (for a while) so the system version is good.

            // Needs both an exact version match and Current state; a newer local build is not
            // "latest".
            LatestVersionOkay = (CurrentClientVersion.Version == LatestRelease.Version) && LatestRelease.State == ReleaseState.Current;

            // Any state other than Current flags an upgrade, including Old, which still counts as
            // okay above.
            UpgradeAvailable = (CurrentClientVersion.State != ReleaseState.Current);
        }
    }
}
