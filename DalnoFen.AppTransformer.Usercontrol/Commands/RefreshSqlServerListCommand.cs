using System;
using System.Windows.Input;
using System.Windows;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using System.Threading.Tasks;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Refreshs the SqlServer list in the database ComboBox
    /// 
    /// </summary>
    public class RefreshSqlServerListCommand : ICommand
    {
        /// <summary>
        /// DatabaseViewModel instance
        /// 
        /// </summary>
        private readonly DatabaseViewModel databaseViewModel;

        /// <summary>
        /// Executes when created
        /// 
        /// </summary>
        /// <param name="databaseViewModel"></param>
        public RefreshSqlServerListCommand(DatabaseViewModel databaseViewModel)
        {
            // The view model is kept for the command's lifetime and provides both the progress bar
            // state and the helper used for the lookup.
            this.databaseViewModel = databaseViewModel;
        }

        /// <summary>
        /// Can Execute Changed event
        /// 
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            // Routing through RequerySuggested lets WPF requery CanExecute on input and focus
            // changes without this command tracking any state.
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Can execute
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public bool CanExecute(object parameter) => true;

        /// <summary>
        /// Executes the refresh of the SqlServer list asynchronously
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public async void Execute(object parameter)
        {
            databaseViewModel.DbProgbarVisibility = Visibility.Visible;
            databaseViewModel.DbProgBarIsIndeterminate = true;

            // The server lookup runs on a pool thread so the UI stays responsive; the list is
            // assigned after the await, back on the calling context. The progress bar stays
            // visible and indeterminate until the lookup returns.
            databaseViewModel.SqlServerNames = await Task.Run(() => databaseViewModel.MainViewModel.DatabaseHelper.GetAvailableSqlServerNames());

            // If the lookup throws, these two lines are skipped, so the progress bar remains
            // visible.
            databaseViewModel.DbProgbarVisibility = Visibility.Hidden;
            databaseViewModel.DbProgBarIsIndeterminate = false;
        }
    }
}
