using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step: choose the transform mode.
    /// </summary>
    public partial class TransformSelectorView : UserControl
    {
        public TransformSelectorView()
        {
            InitializeComponent();
        }
    }
}
