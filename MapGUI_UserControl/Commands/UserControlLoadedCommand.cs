/*
 * Fills the SQL Server name list when the user control is loaded. An indeterminate progress bar is
 * shown while the database helper runs on a worker thread.
 */
using System;
using System.Windows;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class UserControlLoadedCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public UserControlLoadedCommand(MapGUI_UserControl_ViewModel viewModel)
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

            // The result is assigned even if null or empty, as in the manual server-list refresh.
            // Without ConfigureAwait(false), the lines after the await resume on the captured UI
            // context.
            viewModel.SqlServerNames = await System.Threading.Tasks.Task.Run(() =>
            {
                return viewModel.DatabaseHelper.GetAvailableSqlServerNames();
            });

            // Skipped if the lookup throws, so the bar would stay visible.
            viewModel.DbProgbarVisibility = Visibility.Hidden;
            viewModel.DbProgBarIsIndeterminate = false;
        }
    }
}
