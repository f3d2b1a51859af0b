using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step: the transformer grid of the chosen mode, with filter, rebuild and reset.
    /// </summary>
    public partial class TransformerView : UserControl
    {
        public TransformerView()
        {
            InitializeComponent();
        }
    }
}
