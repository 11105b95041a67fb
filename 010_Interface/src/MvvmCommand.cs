using System;
using System.Windows;
using System.Windows.Input;

namespace Interface
{
    /// <summary>
    /// A DependencyObject so the view can bind to its button state. Like any DependencyObject, it
    /// belongs to the thread that created it.
    /// </summary>
    public class MvvmCommand : DependencyObject, ICommand, IDisposable
    {
        #region dependencyproperty

        public static readonly DependencyProperty IsPressedProperty = DependencyProperty.Register("IsPressed", typeof(bool), typeof(MvvmCommand), new PropertyMetadata(false));

        public static readonly DependencyProperty IsVisibleProperty =
            DependencyProperty.Register("IsVisible", typeof(bool), typeof(MvvmCommand), new PropertyMetadata(true));

        public static readonly DependencyProperty IsToggledProperty =
            DependencyProperty.Register("IsToggled", typeof(bool), typeof(MvvmCommand), new UIPropertyMetadata(false));

        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(MvvmCommand), new UIPropertyMetadata(null));

        public static readonly DependencyProperty TagProperty =
            DependencyProperty.Register("Tag", typeof(object), typeof(MvvmCommand), new UIPropertyMetadata(null));

        /// <summary>
        /// Bound controls ask CanExecute again whenever WPF suggests a requery: after input, on a
        /// focus change, or on CommandManager.InvalidateRequerySuggested.
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        /// <summary>
        /// Defaults to false. The action constructor sets it to true; the parameterless constructor
        /// leaves it false.
        /// </summary>
        public static readonly DependencyProperty IsButtonEnabledProperty =
            DependencyProperty.Register("IsButtonEnabled", typeof(bool), typeof(MvvmCommand), new PropertyMetadata(false));

        public static readonly DependencyProperty NameProperty =
            DependencyProperty.Register("Name", typeof(string), typeof(MvvmCommand), new UIPropertyMetadata(null));

        #endregion

        #region properties
        /// <summary>
        /// Handles the visual checked state of a togglebutton
        /// </summary>
        public bool IsPressed
        {
            get { return (bool)GetValue(IsPressedProperty); }
            set { SetValue(IsPressedProperty, value); }
        }

        /// <summary>
        /// Whether the button is visible or not
        /// </summary>
        public bool IsVisible
        {
            get { return (bool)GetValue(IsVisibleProperty); }
            set { SetValue(IsVisibleProperty, value); }
        }

        /// <summary>
        /// IsToggled is a way of indicating "on" state on buttons that don't have that builtin.
        /// therefore DOES NOT WORK ON RadionButton and CheckBox!
        /// </summary>
        public bool IsToggled
        {
            get { return (bool)GetValue(IsToggledProperty); }
            set { SetValue(IsToggledProperty, value); }
        }

        /// <summary>
        /// A handy text property to bind to in the view
        /// </summary>
        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        /// <summary>
        /// Arbitrary object passing that may be used however the callee wants
        /// </summary>
        public object Tag
        {
            get { return GetValue(TagProperty); }
            set { SetValue(TagProperty, value); }
        }

        /// <summary>
        /// i.e. Is button enabled, NOT IsEnabled, that's reserved for the internal command
        /// enabling and disabling
        /// </summary>
        public bool IsButtonEnabled
        {
            get { return (bool)GetValue(IsButtonEnabledProperty); }
            set { SetValue(IsButtonEnabledProperty, value); }
        }

        /// <summary>
        /// A handy name just for the object, nothing to do with RelayCommand
        /// </summary>
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        #endregion

        #region methods
        /// <summary>
        /// An action is required. A null canExecute means the command is always executable.
        /// </summary>
        public MvvmCommand(Action<object> execute, Func<object, bool> canExecute = null)
        {
            if (execute == null)
            {
                throw new ArgumentNullException("command");
            }

            _canExecute = canExecute ?? (parmeter => AlwaysCanExecute());

            _execute = execute;
            IsButtonEnabled = true;
        }
        #endregion

        /// <summary>
        /// With no action, Execute only sets IsPressed and CanExecute returns true.
        /// </summary>
        public MvvmCommand() {}

        #region logic

        Action<object> _execute;
        Func<object, bool> _canExecute;

        private static bool AlwaysCanExecute()
        {
            return true;
        }

        #endregion  

        /// <summary>
        /// Runs the predicate and clears IsPressed. Bound controls requery through
        /// CanExecuteChanged, not through this.
        /// </summary>
        public void EvaluateCanExecute()
        {
            CanExecute(this);
        }

        public virtual void Execute(object parameter)
        {
            // Set before the action runs. It stays true until the next CanExecute call clears it.
            IsPressed = true;
            if (_execute != null)
            {
                _execute(parameter);
            }
        }
        public virtual bool CanExecute(object parameter)
        {
            IsPressed = false;

            // A null predicate, from the parameterless constructor or after Dispose, counts as
            // executable.
            return _canExecute == null || _canExecute(parameter);
        }

        /// <summary>
        /// After this call Execute does nothing and CanExecute returns true.
        /// </summary>
        public void Dispose()
        {
           _execute = null;
           _canExecute = null;
        }

    }
}
