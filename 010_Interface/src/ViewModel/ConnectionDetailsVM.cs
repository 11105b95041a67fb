using Core.Model;
using Interface.View.Dialogs;
using System.Windows;

namespace Interface.ViewModel
{
    /// <summary>
    /// The phone system's connection details (address, user, password) as the INI holds them. OK
    /// writes them to the INI and closes the dialog with DialogResult true; Cancel closes it with
    /// false. The engine reads them when it is next made.
    /// </summary>
    public class ConnectionDetailsVM : ViewModelBase
    {
        public static readonly DependencyProperty IPAddressProperty = DependencyProperty.Register("IPAddress", typeof(string), typeof(ConnectionDetailsVM), new PropertyMetadata(""));
        public string IPAddress { get => (string)GetValue(IPAddressProperty); set => SetValue(IPAddressProperty, value); }

        public static readonly DependencyProperty UsernameProperty = DependencyProperty.Register("Username", typeof(string), typeof(ConnectionDetailsVM), new PropertyMetadata(""));
        public string Username { get => (string)GetValue(UsernameProperty); set => SetValue(UsernameProperty, value); }

        public static readonly DependencyProperty PasswordProperty = DependencyProperty.Register("Password", typeof(string), typeof(ConnectionDetailsVM), new PropertyMetadata(""));
        public string Password { get => (string)GetValue(PasswordProperty); set => SetValue(PasswordProperty, value); }

        public static readonly DependencyProperty OkCommandProperty = DependencyProperty.Register("OkCommand", typeof(MvvmCommand), typeof(ConnectionDetailsVM));
        public MvvmCommand OkCommand { get => (MvvmCommand)GetValue(OkCommandProperty); set => SetValue(OkCommandProperty, value); }

        public static readonly DependencyProperty CancelCommandProperty = DependencyProperty.Register("CancelCommand", typeof(MvvmCommand), typeof(ConnectionDetailsVM));
        public MvvmCommand CancelCommand { get => (MvvmCommand)GetValue(CancelCommandProperty); set => SetValue(CancelCommandProperty, value); }

        private ConfigModel _config = new ConfigModel();

        /// <summary>
        /// window must be shown with ShowDialog, as its DialogResult is set.
        /// </summary>
        public ConnectionDetailsVM(ConnectionDetails window)
        {
            IPAddress = _config.VxIPAddress;
            Username = _config.VxUsername;
            Password = _config.VxPassword;

            OkCommand = new MvvmCommand(parameter =>
            {
                _config.VxIPAddress = IPAddress;
                _config.VxUsername = Username;
                _config.VxPassword = Password;
                window.DialogResult = true;
            });
            CancelCommand = new MvvmCommand(parameter =>
            {
                window.DialogResult = false;
            });
        }
    }
}
