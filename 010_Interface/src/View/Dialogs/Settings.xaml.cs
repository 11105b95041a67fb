/*
 * Window code-behind whose only work is binding to the settings view model passed in by the
 * caller.
 */
using Interface.ViewModel;
using System.Windows;
using System.Windows.Controls;

namespace Interface.View.Dialogs
{
    /// <summary>
    /// Interaction logic for Settings.xaml
    /// </summary>
    public partial class Settings : Window
    {

        public Settings(SettingsVM settings)
        {
            InitializeComponent();
            this.DataContext = settings;
            
        }
    }
}
