/*
 * Wraps one directory entry for WPF binding, exposing its caller name, number, location, privacy
 * flag and a selection flag as dependency properties so bound views are notified of changes. One
 * constructor starts blank with a new DirectoryEntryModel; the other copies fields from an
 * existing model once and keeps that model in Model. Nothing in this class writes later edits back
 * to Model.
 */
using Core;
using System.Windows;

namespace Interface.ViewModel
{
    public class DirectoryEntryVM : ViewModelBase
    {
        #region Dependency Properties

        /// <summary>
        /// The empty-string default means a fresh instance reads as "" rather than null.
        /// </summary>
        public static readonly DependencyProperty CallerNameProperty =
            DependencyProperty.Register("CallerName", typeof(string), typeof(DirectoryEntryVM),
                new PropertyMetadata(""));

        public string CallerName
        {
            get { return (string)GetValue(CallerNameProperty); }
            set { SetValue(CallerNameProperty, value); }
        }

        public static readonly DependencyProperty NumberProperty =
            DependencyProperty.Register("Number", typeof(string), typeof(DirectoryEntryVM), new PropertyMetadata(""));

        public string Number
        {
            get { return (string)GetValue(NumberProperty); }
            set { SetValue(NumberProperty, value); }
        }

        public static readonly DependencyProperty LocationProperty =
            DependencyProperty.Register("Location", typeof(string), typeof(DirectoryEntryVM), new PropertyMetadata(""));

        public string Location
        {
            get { return (string)GetValue(LocationProperty); }
            set { SetValue(LocationProperty, value); }
        }

        public static readonly DependencyProperty IsPrivateProperty = DependencyProperty.Register("IsPrivate",
            typeof(bool), typeof(DirectoryEntryVM), new PropertyMetadata(false));

        public bool IsPrivate
        {
            get { return (bool)GetValue(IsPrivateProperty); }
            set { SetValue(IsPrivateProperty, value); }
        }

        /// <summary>
        /// Both constructors reset this to false, so a new wrapper always starts unselected.
        /// </summary>
        public static readonly DependencyProperty SelectedProperty = DependencyProperty.Register("Selected",
            typeof(bool), typeof(DirectoryEntryVM), new PropertyMetadata(false));

        public bool Selected
        {
            get { return (bool)GetValue(SelectedProperty); }
            set { SetValue(SelectedProperty, value); }
        }

        /// <summary>
        /// No metadata is given, so the default is null until a constructor assigns it.
        /// </summary>
        public static readonly DependencyProperty ModelProperty =
            DependencyProperty.Register("Model", typeof(DirectoryEntryModel), typeof(DirectoryEntryVM));

        public DirectoryEntryModel Model
        {
            get { return (DirectoryEntryModel)GetValue(ModelProperty); }
            set { SetValue(ModelProperty, value); }
        }

        #endregion

        #region Constructor
        public DirectoryEntryVM()
        {
            CallerName = "";
            Number = "";
            Location = "";
            // This overrides the registered default of false, so a blank entry starts as private.
            IsPrivate = true;
            Selected = false;
            Model = new DirectoryEntryModel();
        }

        public DirectoryEntryVM(DirectoryEntryModel entry)
        {
            Model = entry;
            CallerName = entry.Name;
            Number = entry.Number;
            Location = entry.Location;
            // Private means the model has a non-empty studio name: "" gives false, any name such
            // as "A" gives true; a null StudioName would throw here.
            IsPrivate = entry.StudioName.Length > 0;
            Selected = false;
        }

        #endregion
    }
}
