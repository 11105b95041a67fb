/*
 * Login dialog. Its view model is built from the cloud connection, the model, this client's MAC
 * and the other clients' MACs, receives this window, and is bound as DataContext. The typed
 * password is exposed only as a SecureString read from the password box.
 */
using System;
using System.Diagnostics;
using System.Security;
using System.Windows;
using System.Windows.Navigation;
using Core.Cloud;
using Core.Model;
using Interface.ViewModel;


namespace Interface.View.Dialogs
{
    public partial class AccountLogin 
    {
        public Interface.ViewModel.AccountDetailsVM AccountDetails
        {
            get { return (AccountDetailsVM)GetValue(AccountDetailsProperty); }
            set { SetValue(AccountDetailsProperty, value); }
        }
        public static readonly DependencyProperty AccountDetailsProperty =
            DependencyProperty.Register("AccountDetails", typeof(AccountDetailsVM), typeof(AccountLogin));

        public AccountLogin(SignalR cloudComms, BrabevexModel brabevexModel,  string clientMac, System.Collections.Generic.List<string> otherClientMacs)
        {
            InitializeComponent();
            AccountDetails = new AccountDetailsVM(this, brabevexModel, cloudComms, clientMac, otherClientMacs);
            DataContext = AccountDetails;
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Starts a process for the link's absolute URI and marks the event handled so the
            // window does not navigate by itself.
            ProcessStartInfo sInfo = new ProcessStartInfo(e.Uri.AbsoluteUri);
            Process.Start(sInfo);
            e.Handled = true;
        }

        public SecureString Password
        {
            get { return UserPassword.SecurePassword; }
        }

   
    }
}
