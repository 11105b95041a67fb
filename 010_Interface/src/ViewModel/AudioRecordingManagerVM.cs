using Core.Model;
using System.Collections.Generic;
using System.Windows;

namespace Interface.ViewModel
{
    /// <summary>
    /// The recordings manager's model: the recordings filed against the calls in the call log,
    /// each of this desk's recordings opened with its OpenFileCommand.
    /// </summary>
    public class AudioRecordingManagerVM : ViewModelBase
    {
        public static readonly DependencyProperty RecordingListProperty = DependencyProperty.Register("RecordingList", typeof(RecordingListVM), typeof(AudioRecordingManagerVM));
        public RecordingListVM RecordingList { get => (RecordingListVM)GetValue(RecordingListProperty); set => SetValue(RecordingListProperty, value); }

        public AudioRecordingManagerVM(List<RecordingModel> recordings, bool twentyFourClock)
        {
            RecordingList = new RecordingListVM(recordings, twentyFourClock);
        }
    }
}
