using Core.Cloud;
using Core.Model;
using Interface.View.Dialogs;
using System.Collections.Generic;
using System.Net;
using System.Windows;

namespace Interface.ViewModel
{
    /// <summary>
    /// The account dialog's model: signs this desk in to the cloud with the account entered. A
    /// successful sign-in closes the dialog with DialogResult true and leaves the result in
    /// Response; anything else stays open with Feedback set.
    /// </summary>
    public class AccountDetailsVM : ViewModelBase
    {
        public static readonly DependencyProperty UserNameProperty = DependencyProperty.Register("UserName", typeof(string), typeof(AccountDetailsVM), new PropertyMetadata(""));
        public string UserName { get => (string)GetValue(UserNameProperty); set => SetValue(UserNameProperty, value); }

        public static readonly DependencyProperty FeedbackProperty = DependencyProperty.Register("Feedback", typeof(string), typeof(AccountDetailsVM), new PropertyMetadata(""));
        public string Feedback { get => (string)GetValue(FeedbackProperty); set => SetValue(FeedbackProperty, value); }

        public static readonly DependencyProperty SignInCommandProperty = DependencyProperty.Register("SignInCommand", typeof(MvvmCommand), typeof(AccountDetailsVM));
        public MvvmCommand SignInCommand { get => (MvvmCommand)GetValue(SignInCommandProperty); set => SetValue(SignInCommandProperty, value); }

        /// <summary>
        /// The last sign-in's result; BadLogin until one is made.
        /// </summary>
        public LoginResponse Response { get; private set; }

        private AccountLogin _window;
        private BrabevexModel _brabevexModel;
        private SignalR _cloudComms;
        private string _clientMac;
        private List<string> _otherClientMacs;

        public AccountDetailsVM(AccountLogin window, BrabevexModel brabevexModel, SignalR cloudComms, string clientMac, List<string> otherClientMacs)
        {
            _window = window;
            _brabevexModel = brabevexModel;
            _cloudComms = cloudComms;
            _clientMac = clientMac;
            _otherClientMacs = otherClientMacs;
            Response = new LoginResponse { LoginState = LoginState.BadLogin };

            SignInCommand = new MvvmCommand(parameter =>
            {
                // The version the cloud is told, as the engine tells it: the INI's override, else
                // the program's.
                ConfigModel config = new ConfigModel();
                Response = _cloudComms.RegisterUser(UserName, new NetworkCredential("", _window.Password).Password, _clientMac, _otherClientMacs,
                    config.VersionOverride ?? config.ClientVersion, _brabevexModel.BrabevexMac, _brabevexModel.Firmware, _brabevexModel.SystemType,
                    _brabevexModel.SystemType.ToString(), _brabevexModel.StudioName, _brabevexModel.ShowName, _brabevexModel.ConnectionDetails.IPAddress.ToString());
                if (Response.LoginState == LoginState.Success)
                {
                    _window.DialogResult = true;
                }
                else
                {
                    Feedback = Response.ServerFeedback.Length > 0 ? Response.ServerFeedback : Response.LoginState.ToString();
                }
            });
        }
    }
}
