/*
 * Backs a modal window that lists the other connected clients and offers three ways out. Each
 * command writes its own number into the host window's Tag, sets DialogResult to true and closes
 * the window. All three report a DialogResult of true, so the code that opened the dialog must
 * read Tag to learn which button was pressed.
 */
#region Assemblies

using System.Collections.Generic;
using System.Windows;

#endregion

namespace Interface.ViewModel
{
    public class ClientLimitVM : ViewModelBase
    {
        #region PROPERTIES

        /// <summary>
        /// The constructor stores the caller's list reference, and nothing in this class changes
        /// the list afterwards.
        /// </summary>
        public static readonly DependencyProperty OtherConnectedClientsProperty = DependencyProperty.Register("OtherConnectedClients", typeof(List<string>), typeof(ClientLimitVM));
        public List<string> OtherConnectedClients { get => (List<string>)GetValue(OtherConnectedClientsProperty); set => SetValue(OtherConnectedClientsProperty, value); }

        public static readonly DependencyProperty ChangeSystemCommandProperty = DependencyProperty.Register("ChangeSystemCommand", typeof(MvvmCommand), typeof(ClientLimitVM));
        public MvvmCommand ChangeSystemCommand { get => (MvvmCommand)GetValue(ChangeSystemCommandProperty); set => SetValue(ChangeSystemCommandProperty, value); }

        public static readonly DependencyProperty ChangeStudioCommandProperty = DependencyProperty.Register("ChangeStudioCommand", typeof(MvvmCommand), typeof(ClientLimitVM));
        public MvvmCommand ChangeStudioCommand { get => (MvvmCommand)GetValue(ChangeStudioCommandProperty); set => SetValue(ChangeStudioCommandProperty, value); }

        public static readonly DependencyProperty CloseCommandProperty = DependencyProperty.Register("CloseCommand", typeof(MvvmCommand), typeof(ClientLimitVM));
        public MvvmCommand CloseCommand { get => (MvvmCommand)GetValue(CloseCommandProperty); set => SetValue(CloseCommandProperty, value); }

        #endregion

        /// <summary>
        /// Fixed at construction; every command writes its result to this window and closes it.
        /// </summary>
        private Window _hostWindow;

        public ClientLimitVM(List<string> Clients, Window hostWindow)
        {
            _hostWindow = hostWindow;
            OtherConnectedClients = Clients;

            SetupCommands();
        }

        private void SetupCommands()
        {
            ChangeSystemCommand = new MvvmCommand(
                (parameter) =>
                {
                    // Tag 1 stands for change-system. The commands below use 2 for change-studio
                    // and 3 for close, and these numbers are the only way the opener can tell the
                    // choices apart.
                    _hostWindow.Tag = 1;
                    // WPF lets DialogResult be set only on a window opened with ShowDialog, and
                    // assigning it there also ends the dialog.
                    _hostWindow.DialogResult = true;
                    _hostWindow.Close();
                }, null);

            ChangeStudioCommand = new MvvmCommand(
                (parameter) =>
                {
                    _hostWindow.Tag = 2;
                    _hostWindow.DialogResult = true;
                    _hostWindow.Close();
                }, null);

            CloseCommand = new MvvmCommand(
                (parameter) =>
                {
                    _hostWindow.Tag = 3;
                    _hostWindow.DialogResult = true;
                    _hostWindow.Close();
                }, null);
        }
    }
}
