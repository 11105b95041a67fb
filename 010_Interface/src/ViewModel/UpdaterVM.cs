using Core.Model;
using Interface.View.Dialogs;
using System.Windows;

namespace Interface.ViewModel
{
    /// <summary>
    /// The updater dialog's model: the running and the latest version, and the install, which has
    /// the engine download the latest release's installer and hand its version to the updater
    /// program. Once handed on, the dialog and the program close so the updater can install.
    /// </summary>
    public class UpdaterVM : ViewModelBase
    {
        public static readonly DependencyProperty CurrentVersionProperty = DependencyProperty.Register("CurrentVersion", typeof(string), typeof(UpdaterVM), new PropertyMetadata(""));
        public string CurrentVersion { get => (string)GetValue(CurrentVersionProperty); set => SetValue(CurrentVersionProperty, value); }

        public static readonly DependencyProperty LatestVersionProperty = DependencyProperty.Register("LatestVersion", typeof(string), typeof(UpdaterVM), new PropertyMetadata(""));
        public string LatestVersion { get => (string)GetValue(LatestVersionProperty); set => SetValue(LatestVersionProperty, value); }

        public static readonly DependencyProperty StatusProperty = DependencyProperty.Register("Status", typeof(string), typeof(UpdaterVM), new PropertyMetadata(""));
        public string Status { get => (string)GetValue(StatusProperty); set => SetValue(StatusProperty, value); }

        private ReleaseInfoModel _releaseInfo;
        private AppVM _appVM;
        private Updater _window;

        public UpdaterVM(ReleaseInfoModel releaseInfo, AppVM appVM, Updater window)
        {
            _releaseInfo = releaseInfo;
            _appVM = appVM;
            _window = window;
            CurrentVersion = appVM.mainModel.ClientVersion.ToString();
            LatestVersion = releaseInfo.LatestRelease.Version?.ToString();
        }

        public async void Install()
        {
            Status = "Downloading " + LatestVersion;
            if (await _appVM.mainModel.InstallRelease(_releaseInfo.LatestRelease))
            {
                _window.Close();
                _appVM.CloseApp();
            }
            else
            {
                Status = "The update could not be downloaded or handed to the updater. Please check the log.";
            }
        }
    }
}
