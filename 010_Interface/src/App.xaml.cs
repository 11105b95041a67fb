using System.Windows.Threading;
using VelroTo.Common;

namespace Interface
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App 
    {

    }
}
