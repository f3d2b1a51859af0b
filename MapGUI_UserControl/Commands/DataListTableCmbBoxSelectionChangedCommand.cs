/*
 * Refreshes the value-list column pickers when a value-list table is chosen. If the parameter is a
 * table name and the view model reports a valid connection string, the table's SQL field names are
 * fetched on a worker thread. That one list then feeds the value, default value, display member
 * and sort order pickers.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class DataListTableCmbBoxSelectionChangedCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public DataListTableCmbBoxSelectionChangedCommand(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public async void Execute(object parameter)
        {
            // A non-string parameter or an invalid connection leaves all four column lists as they
            // were.
            if (parameter is string dataListTable && viewModel.ConnectionStringIsValid)
            {
                // ConfigureAwait(false) means the four assignments below may continue on a
                // thread-pool thread rather than the UI thread.
                viewModel.DataListValueColumnNames = await Task.Run(() =>
                {
                    return viewModel.CommonHelper.GetSqlFieldNames(dataListTable);
                }).ConfigureAwait(false);
                // The other three pickers are set from DataListValueColumnNames as read back after
                // the assignment above, so all four offer the same columns.
                viewModel.DataListDefaultValueColumnNames = viewModel.DataListValueColumnNames;
                viewModel.DataListDisplayMemberColumnNames = viewModel.DataListValueColumnNames;
                viewModel.DataListSortationOrderColumnNames = viewModel.DataListValueColumnNames;
            }
        }
    }
}
