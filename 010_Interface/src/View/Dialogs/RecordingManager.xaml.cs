/*
 * Window code-behind that binds to a recording manager view model supplied by the caller and
 * creates no state of its own.
 */
using Interface.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace Interface.View.Dialogs {
    /// <summary>
    /// Interaction logic for RecordingManager.xaml
    /// </summary>
    public partial class RecordingManager : Window {

        public RecordingManager(AudioRecordingManagerVM recordingManagerVM) {
            InitializeComponent();
            this.DataContext = recordingManagerVM;
        }
    }
}
