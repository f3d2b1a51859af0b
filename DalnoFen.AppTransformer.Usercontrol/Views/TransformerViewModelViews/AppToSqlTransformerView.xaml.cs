using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Views.TransformerViewModelViews
{
    /// <summary>
    /// Interaction logic for AppToSqlTransformerView.xaml
    /// </summary>
    public partial class AppToSqlTransformerView : UserControl
    {
        public AppToSqlTransformerView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Handles double-clicks on every grid cell through the cell style. DataContext must be a
        /// TransformerViewModel whose MainViewModel is already set.
        /// </summary>
        private void DataGridCell_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            (this.DataContext as TransformerViewModel).MainViewModel.CommonHelper.SetCmbBoxToEditMode(sender, e);

        }
    

        /// <summary>
        /// Hands the selected row to the view model, which loads the choice lists for it.
        /// </summary>
        private void TransformerDataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.OriginalSource == TransformerDataGrid)
            {
                (this.DataContext as TransformerViewModel).TransformDataGridSelectionChangedCommand.Execute(TransformerDataGrid.SelectedItem);
            }
        }

        /// <summary>
        /// A row's table changed: its multi-field controls get their columns for that table.
        /// </summary>
        private void TableNameCmbBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            (this.DataContext as TransformerViewModel).TransformDataGridTableNameSelectionChangedCommand.Execute((sender as FrameworkElement).DataContext);
        }
    }
}
