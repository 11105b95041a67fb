/*
 * Mirrors one line's CallDetailsModel in bindable properties: the line constructor copies the
 * model's name, number, location, comment, gender, disposition id and caution into them, and Save
 * copies them back before asking the line to save. SaveCommand can run only while the line is not
 * Idle, and it checks the line each time. Between those two copies the properties and the model
 * are separate, so edits made in the view reach the model only through Save.
 */
using Core.Model;
using System.Windows;

namespace Interface.ViewModel
{
    /// <summary>
    /// The screener's details for the caller on one line: name, number, location, comment,
    /// disposition, gender and caution. Save writes them to the line's CallDetailsModel and sends
    /// them to the phone system as the line's comment.
    /// </summary>
    public class CallDetailsVM : ViewModelBase
    {
        public static readonly DependencyProperty CallerNameProperty = DependencyProperty.Register("CallerName", typeof(string), typeof(CallDetailsVM), new PropertyMetadata(""));
        public string CallerName { get => (string)GetValue(CallerNameProperty); set => SetValue(CallerNameProperty, value); }

        public static readonly DependencyProperty NumberProperty = DependencyProperty.Register("Number", typeof(string), typeof(CallDetailsVM), new PropertyMetadata(""));
        public string Number { get => (string)GetValue(NumberProperty); set => SetValue(NumberProperty, value); }

        public static readonly DependencyProperty LocationProperty = DependencyProperty.Register("Location", typeof(string), typeof(CallDetailsVM), new PropertyMetadata(""));
        public string Location { get => (string)GetValue(LocationProperty); set => SetValue(LocationProperty, value); }

        public static readonly DependencyProperty CommentProperty = DependencyProperty.Register("Comment", typeof(string), typeof(CallDetailsVM), new PropertyMetadata(""));
        public string Comment { get => (string)GetValue(CommentProperty); set => SetValue(CommentProperty, value); }

        /// <summary>
        /// GenderType as an int (Unknown 0, Male 1, Female 2), as the gender icon converter takes it.
        /// </summary>
        public static readonly DependencyProperty GenderProperty = DependencyProperty.Register("Gender", typeof(int), typeof(CallDetailsVM), new PropertyMetadata(0));
        public int Gender { get => (int)GetValue(GenderProperty); set => SetValue(GenderProperty, value); }

        public static readonly DependencyProperty DispositionIDProperty = DependencyProperty.Register("DispositionID", typeof(int), typeof(CallDetailsVM), new PropertyMetadata(0));
        public int DispositionID { get => (int)GetValue(DispositionIDProperty); set => SetValue(DispositionIDProperty, value); }

        public static readonly DependencyProperty CautionsProperty = DependencyProperty.Register("Cautions", typeof(CautionsVM), typeof(CallDetailsVM));
        public CautionsVM Cautions { get => (CautionsVM)GetValue(CautionsProperty); set => SetValue(CautionsProperty, value); }

        public static readonly DependencyProperty SaveCommandProperty = DependencyProperty.Register("SaveCommand", typeof(MvvmCommand), typeof(CallDetailsVM));
        public MvvmCommand SaveCommand { get => (MvvmCommand)GetValue(SaveCommandProperty); set => SetValue(SaveCommandProperty, value); }

        /// <summary>
        /// Set by an edit of the caution; Save clears it.
        /// </summary>
        public bool RequiresSave { get; set; }

        /// <summary>
        /// The line whose details are shown; Save and the SaveCommand check read its current state
        /// and details, not values taken at construction.
        /// </summary>
        private LineModel _lineModel;

        /// <summary>
        /// Leaves every property at its registered default, with no line, Cautions or SaveCommand;
        /// Dispose's null checks allow for this.
        /// </summary>
        public CallDetailsVM()
        {
        }

        public CallDetailsVM(LineModel lineModel)
        {
            _lineModel = lineModel;
            CallDetailsModel details = lineModel.CallDetails;
            CallerName = details.Name;
            Number = details.Number;
            Location = details.Location;
            Comment = details.Comment;
            // The enum's numeric value, so Save can cast it straight back to GenderType.
            Gender = (int)details.Gender;
            // Only the id is copied; Save writes it back into this same SelectedDisposition
            // object.
            DispositionID = details.SelectedDisposition.ID;
            Cautions = new CautionsVM(new CautionVM((int)details.CautionDetails.CautionLevel), details.CautionDetails.CautionComment, lineModel, this);
            // The offered level that matches, so the picker shows it selected.
            Cautions.Caution = Cautions.AvailableCautions[(int)details.CautionDetails.CautionLevel];
            // Cleared after the caution is assigned, so loading the line's own values does not
            // mark the details as needing a save.
            RequiresSave = false;

            // Details are saved to a line with a call on it.
            SaveCommand = new MvvmCommand(parameter => Save(), parameter => _lineModel.State != LineModelState.Idle);
        }

        /// <summary>
        /// Copies each property into the line's existing CallDetailsModel rather than replacing it,
        /// then resets RequiresSave.
        /// </summary>
        private void Save()
        {
            CallDetailsModel details = _lineModel.CallDetails;
            details.Name = CallerName;
            details.Number = Number;
            details.Location = Location;
            details.Comment = Comment;
            details.Gender = (GenderType)Gender;
            details.SelectedDisposition.ID = DispositionID;
            // Caution levels are held as ints in the view model and are cast back to CautionAlert
            // here.
            details.CautionDetails.CautionLevel = (CautionAlert)Cautions.Caution.CautionLevel;
            details.CautionDetails.CautionComment = Cautions.CautionComment;
            // Called last, after every field has been written back to the model.
            _lineModel.SaveCallDetails();
            RequiresSave = false;
        }

        public override void Dispose()
        {
            // Null-conditional because the parameterless constructor creates neither command.
            SaveCommand?.Dispose();
            Cautions?.CautionPickerCommand?.Dispose();
            base.Dispose();
        }
    }
}
