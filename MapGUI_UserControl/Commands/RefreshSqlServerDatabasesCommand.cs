/*
 * Reloads the database list for the selected SQL Server. While the database helper runs on a
 * worker thread, an indeterminate progress bar is shown, and it is hidden again afterwards.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class RefreshSqlServerDatabasesCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public RefreshSqlServerDatabasesCommand(MapGUI_UserControl_ViewModel viewModel)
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

        /// <summary>
        /// Without ConfigureAwait(false), the code after the await resumes on the captured UI
        /// context, so the property setters run there.
        /// </summary>
        public async void Execute(object parameter)
        {

            viewModel.DbProgbarVisibility = Visibility.Visible;
            viewModel.DbProgBarIsIndeterminate = true;

            var databasesList = await Task.Run(() =>
            {
                return viewModel.DatabaseHelper.GetSelectedSqlServerDatabases();
            });

            // A null or empty result keeps the databases already shown instead of clearing the
            // list.
            if (databasesList != null && databasesList.Count > 0)
            {
                viewModel.SqlServerDatabases = databasesList;
            }

            // If the helper throws, the await rethrows and these lines are skipped, leaving the
            // bar visible.
            viewModel.DbProgbarVisibility = Visibility.Hidden;
            viewModel.DbProgBarIsIndeterminate = false;
        }
    }
}
