using Core.Model;
using Interface.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace Interface.View.Dialogs {
    /// <summary>
    /// Interaction logic for Updater.xaml
    /// </summary>
    public partial class Updater : Window {

        UpdaterVM UpdateVM;
        /// <summary>
        /// releaseInfo describes the update this dialog shows and can install.
        /// </summary>
        public Updater(ReleaseInfoModel releaseInfo, AppVM appVM) {
            InitializeComponent();

            // Built after InitializeComponent and handed this window, so the view model can act on
            // the dialog.
            UpdateVM = new UpdaterVM(releaseInfo, appVM, this);

            this.DataContext = UpdateVM;
        }

        /// <summary>
        /// Install: the release is downloaded and handed to the updater program.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e) {
            UpdateVM.Install();
        }

        /// <summary>
        /// Later: the dialog closes and the program runs on.
        /// </summary>
        private void Button_Click_1(object sender, RoutedEventArgs e) {
            Close();
        }
    }
}
