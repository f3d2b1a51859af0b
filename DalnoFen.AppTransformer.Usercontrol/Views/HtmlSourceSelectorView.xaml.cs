using System.Windows.Controls;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step (HTML to app): the address or file of the HTML page.
    /// </summary>
    public partial class HtmlSourceSelectorView : UserControl
    {
        public HtmlSourceSelectorView()
        {
            InitializeComponent();
        }
    }
}
