using System.Windows;

namespace Interface.ViewModel
{
    /// <summary>
    /// Base of every view model: a DependencyObject, so its properties are dependency properties
    /// and it belongs to the dispatcher of the thread that created it.
    /// </summary>
    public class ViewModelBase : DependencyObject
    {
        public static readonly DependencyProperty NameProperty =
            DependencyProperty.Register("Name", typeof(string), typeof(ViewModelBase), new PropertyMetadata(""));
        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        /// <summary>
        /// Releases what the view model holds; the base holds nothing.
        /// </summary>
        public virtual void Dispose()
        {
        }

        /// <summary>
        /// For a view's Loaded event; the base does nothing.
        /// </summary>
        public virtual void OnLoaded(object sender, RoutedEventArgs e)
        {
        }
    }
}
