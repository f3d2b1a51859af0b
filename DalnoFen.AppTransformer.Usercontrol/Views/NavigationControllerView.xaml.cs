using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Back, forward, restart and create buttons of the wizard.
    /// </summary>
    public partial class NavigationControllerView : UserControl
    {
        public NavigationControllerView()
        {
            InitializeComponent();
        }
    }
}
