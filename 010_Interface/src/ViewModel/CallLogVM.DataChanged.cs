using System;

namespace Interface.ViewModel
{
    public partial class CallLogVM
    {
        /// <summary>
        /// The model changed: its values are copied into the dependency properties again, on this
        /// object's dispatcher, as the constructor copies them.
        /// </summary>
        private void _model_DataChanged(object sender, EventArgs e)
        {
            Dispatcher.Invoke(() =>
            {
                CallerName = Model.Name.Length > 0 ? Model.Name : Model.Number;
                Comment = Model.Comment;
                StartTime = Model.StartTime;
                string ampm = StartTime.Hour >= 12 ? "PM" : "AM";
                StartTimeString = _twentyFourHourMode ? StartTime.ToString("HH:mm") : StartTime.ToString("hh:mm") + " " + ampm;
                Location = Model.Location;
                Direction = Model.Direction.ToString();
                Answered = Model.Answered;
                OnAir = Model.OnAir;
                DispositionID = Model.DispositionID.GetValueOrDefault(0);
                CautionLevel = Model.CautionLevel.GetValueOrDefault(0);
                HasRecording = Model.Recordings.Count > 0;
            });
        }
    }
}
