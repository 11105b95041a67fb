/*
 * Builds a view model from the model's list of other connected clients and this window, then makes
 * it the window's binding source.
 */
using Interface.ViewModel;
using System.Windows;

namespace Interface.View.Dialogs
{
    /// <summary>
    /// Interaction logic for ClientLimit.xaml
    /// </summary>
    public partial class ClientLimit : Window
    {
        ClientLimitVM limitVM;
        public ClientLimit(AppVM appVM)
        {
            InitializeComponent();
            limitVM = new ClientLimitVM(appVM.mainModel.BrabevexModel.OtherConnectedClients, this);
            this.DataContext = limitVM;
        }


    }
}
