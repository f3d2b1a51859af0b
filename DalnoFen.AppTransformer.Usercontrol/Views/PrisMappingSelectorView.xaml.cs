using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step (app to SQL): choose an existing PRIS mapping or create a new one.
    /// </summary>
    public partial class PrisMappingSelectorView : UserControl
    {
        public PrisMappingSelectorView()
        {
            InitializeComponent();
        }
    }
}
