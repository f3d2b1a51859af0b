using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step: choose what to create, and the log of the creation.
    /// </summary>
    public partial class CreatorView : UserControl
    {
        public CreatorView()
        {
            InitializeComponent();
        }
    }
}
