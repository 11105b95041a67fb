/*
 * Creates a regional settings view model, loads it from the application's regional settings model,
 * and exposes it both as a dependency property and as the data context.
 */
using Interface.ViewModel;
using System.Windows;

namespace Interface.View.Dialogs
{
    /// <summary>
    /// Interaction logic for RegionalSettings.xaml
    /// </summary>
    public partial class RegionalSettings : Window
    {
        public static readonly DependencyProperty RegionalDetailsProperty




        = DependencyProperty.Register("RegionalDetails", typeof(RegionalSettingsVM),
                typeof(Interface.View.Dialogs.RegionalSettings));
        public RegionalSettingsVM RegionalDetails
        {
            get { return (RegionalSettingsVM)GetValue(RegionalDetailsProperty); }
            set { SetValue(RegionalDetailsProperty, value); }
        }

        public RegionalSettings(AppVM appVM)
        {
            InitializeComponent();
            RegionalDetails = new RegionalSettingsVM(appVM);
            // Loading happens before DataContext is set, so bindings first resolve against the
            // loaded values.
            RegionalDetails.LoadSettings(appVM.mainModel.RegionalSettingsModel);
            this.DataContext = RegionalDetails;

        }
    }
}
