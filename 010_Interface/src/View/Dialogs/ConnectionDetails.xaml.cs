/*
 * Connection details dialog: the constructor builds the view, gives a ConnectionDetailsVM a
 * reference to this window, binds it as DataContext, and keeps its own ConfigModel.
 */
using System.Windows;
using Core.Model;
using Interface.ViewModel;

namespace Interface.View.Dialogs
{
    /// <summary>
    /// Interaction logic for ConnectionDetails.xaml
    /// </summary>
    public partial class ConnectionDetails
    {
        private ConnectionDetailsVM ConDetailsVM;

        public ConnectionDetails()
        {
            InitializeComponent();
            _configModel = new ConfigModel();
            ConDetailsVM = new ConnectionDetailsVM(this);
            DataContext = ConDetailsVM;

        }

        private ConfigModel _configModel;

    }
}
