using System;
using System.Windows.Input;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;
using DalnoFen.Models.Pris;
using System.Threading.Tasks;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// Loads the column names for the primary, foreign & identity-ComboBoxes
    /// 
    /// </summary>
    public class TablesDataGridSelectionChangedCommand : ICommand
    {
        /// <summary>
        /// TablesViewModel instance
        /// 
        /// </summary>
        private readonly TablesViewModel tablesViewModel;

        /// <summary>
        /// Executes when created
        /// 
        /// </summary>
        /// <param name="tablesViewModel"></param>
        public TablesDataGridSelectionChangedCommand(TablesViewModel tablesViewModel)
        {
            this.tablesViewModel = tablesViewModel;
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
        public bool CanExecute(object parameter) => true;

        /// <summary>
        /// Executes the load of the ColumnNames asynchronously
        /// 
        /// </summary>
        /// <param name="parameter"></param>
        public async void Execute(object parameter)
        {
            // A parameter that is not a Table, including null, is ignored and no field names are
            // loaded.
            Table table = parameter as Table;
            // Field names are only queried once a connection test has marked the connection string
            // valid, which avoids a database call that would fail.
            if (table != null && tablesViewModel.MainViewModel.DatabaseViewModel.ConnectionStringIsValid)
            {
                // A single query feeds all three key ComboBoxes, because any column of the table
                // can serve as a primary, foreign or identity key.
                tablesViewModel.TablePrimaryKeyFields = await Task.Run(() => tablesViewModel.MainViewModel.CommonHelper.GetSqlFieldNames(table.Name)).ConfigureAwait(false);
                // All three properties end up referring to the same collection instance, so a
                // change made through one of them is visible through the others.
                tablesViewModel.TableForeignKeyFields = tablesViewModel.TablePrimaryKeyFields;
                tablesViewModel.TableIdentityFields = tablesViewModel.TablePrimaryKeyFields;
            }
        }
    }
}
