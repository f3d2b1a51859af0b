using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step (app to SQL): the master/detail relations between the mapping's tables.
    /// </summary>
    public partial class RelationsView : UserControl
    {
        public RelationsView()
        {
            InitializeComponent();
        }
    }
}
