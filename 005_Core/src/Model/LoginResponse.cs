using XScreenCloud.DTO;

namespace Core.Model
{
    /// <summary>
    /// A new instance always has a LicenseInfo of type None and empty strings, so callers never see
    /// null fields.
    /// </summary>
    public class LoginResponse
    {
        public LoginState LoginState { get; set; }

        public LicenseModel LicenseInfo { get; set; }

        public string NewClientMac = "";

        //a message to be shown to the user
        public string ServerFeedback = "";

        //server token to authenticate the client
        public string SecureToken = "";

        public LoginResponse()
        {
            LicenseInfo = new LicenseModel();
        }
    }
}
