/*
 * Re-discovers the available SQL Server names on a worker thread, showing an indeterminate
 * progress bar until the lookup finishes.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class RefreshSqlServerListCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public RefreshSqlServerListCommand(MapGUI_UserControl_ViewModel viewModel)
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
            viewModel.DbProgbarVisibility = Visibility.Visible;
            viewModel.DbProgBarIsIndeterminate = true;

            var serverList = await Task.Run(() =>
            {
                return viewModel.DatabaseHelper.GetAvailableSqlServerNames();
            });

            // Unlike the database refresh, the result is assigned even when it is null or empty,
            // so it replaces the current list.
            viewModel.SqlServerNames = serverList;

            // Reached only if the lookup returned normally; an exception skips hiding the bar.
            viewModel.DbProgbarVisibility = Visibility.Hidden;
            viewModel.DbProgBarIsIndeterminate = false;
        }
    }
}
