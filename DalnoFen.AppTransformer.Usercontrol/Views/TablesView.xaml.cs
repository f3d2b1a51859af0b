using System.Windows.Controls;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;

namespace DalnoFen.AppTransformer.Usercontrol.Views
{
    /// <summary>
    /// Wizard step: the SQL tables of the mapping, with their key fields.
    /// </summary>
    public partial class TablesView : UserControl
    {
        public TablesView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Loads the column names of the selected table for the key combo boxes.
        /// </summary>
        private void TablesDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.OriginalSource == TablesDataGrid && DataContext is TablesViewModel tablesViewModel)
            {
                tablesViewModel.TablesDataGridSelectionChangedCommand.Execute(TablesDataGrid.SelectedItem);
            }
        }
    }
}
