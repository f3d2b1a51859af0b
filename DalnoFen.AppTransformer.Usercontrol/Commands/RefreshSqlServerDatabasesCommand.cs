/*
 * Loads the list of SQL Server databases for the database page on a background task and shows an
 * indeterminate progress bar while the load runs.
 */
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.AppTransformer.Usercontrol.ViewModels.Base;
using System;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Command to fill the list of sql server databases for a given configuration.
    /// </summary>
    public class RefreshSqlServerDatabasesCommand : ICommand
    {

        #region Fields

        private readonly DatabaseViewModel databaseViewModel;

        #endregion

        #region Properties

        #endregion

        #region Constructors

        public RefreshSqlServerDatabasesCommand(DatabaseViewModel databaseViewModel)
        {
            this.databaseViewModel = databaseViewModel;
        }

        #endregion

        #region ICommand Members

        public event EventHandler CanExecuteChanged { add => CommandManager.RequerySuggested += value; remove => CommandManager.RequerySuggested -= value; }

        public bool CanExecute(object parameter)
        {
            // Always returns true, so a refresh can be requested at any time.
            return true;
        }

        /// <summary>
        /// This is async void because ICommand.Execute returns void; awaiting Task.Run keeps the UI
        /// thread free while the helper queries the server, and the lines after the await resume on
        /// the captured UI context.
        /// </summary>
        public async void Execute(object parameter)
        {
            databaseViewModel.DbProgbarVisibility = Visibility.Visible;
            databaseViewModel.DbProgBarIsIndeterminate = true;

            ObservableCollection<string> databases = await Task.Run(() => databaseViewModel.MainViewModel.DatabaseHelper.GetSelectedSqlServerDatabases());
            // A null or empty result leaves the previously shown database list unchanged.
            if (databases != null && databases.Count > 0)
            {
                databaseViewModel.SqlServerDatabases = databases;
            }

            // Hides the progress bar and stops its animation after the load, whatever the result.
            databaseViewModel.DbProgbarVisibility = Visibility.Hidden;
            databaseViewModel.DbProgBarIsIndeterminate = false;
        }
        #endregion
    }

}
