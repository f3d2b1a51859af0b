using System;
using System.Windows.Input;
using System.Windows;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.Pris;
using System.Threading.Tasks;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Tests the Sql connection string
    /// 
    /// </summary>
    public class TestSqlConnectionCommand : ICommand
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
        public TestSqlConnectionCommand(DatabaseViewModel databaseViewModel)
        {
            this.databaseViewModel = databaseViewModel;
        }

        /// <summary>
        /// Can Execute Changed event
        /// 
        /// </summary>
        public event EventHandler CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        /// <summary>
        /// Can execute
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        public bool CanExecute(object parameter) {

            // Both the server and the database name must be present before a test can run; a null
            // mapping or null Database is treated as empty.
            if (string.IsNullOrEmpty(databaseViewModel.MainViewModel.PRIS_Mapping?.Database?.ServerName))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(databaseViewModel.MainViewModel.PRIS_Mapping?.Database?.DatabaseName))
            {
                return false;
            }

            return true;
        }  

        /// <summary>
        /// Executes the Sql connection test asynchronously while showing the progress bar on the databaseViewModel
        /// which is triggered by the command which is tightened to the button in the DatabaseTabItem
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public async void Execute(object parameter)
        {
            // Shows indeterminate progress because the duration of the connection test is unknown.
            databaseViewModel.DbProgbarVisibility = Visibility.Visible;
            databaseViewModel.DbProgBarIsIndeterminate = true;

            // The test runs on a pool thread; its result is stored elsewhere, for example in
            // ConnectionStringIsValid, and nothing is returned here.
            await Task.Run(() => { databaseViewModel.MainViewModel.DatabaseHelper.TestSqlConnection();  });

            // this will force the CommandManager to raise the RequerySuggested event
            //
            CommandManager.InvalidateRequerySuggested();        

            // The progress bar is hidden only after the requery above, so commands such as Forward
            // reflect the new validity as soon as it is known.
            databaseViewModel.DbProgbarVisibility = Visibility.Hidden;
            databaseViewModel.DbProgBarIsIndeterminate = false;
        }
    }
}
