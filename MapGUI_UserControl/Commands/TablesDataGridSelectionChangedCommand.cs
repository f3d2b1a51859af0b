/*
 * When a table row is selected and the connection is valid, this loads the table's SQL column
 * names on a worker thread. The one list then goes to all seven column pickers of the table
 * editor: primary key, foreign key, identity, task modification time, task id, sort order and
 * where clause.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class TablesDataGridSelectionChangedCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public TablesDataGridSelectionChangedCommand(MapGUI_UserControl_ViewModel viewModel)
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
            // The query uses table.Name. A parameter that is not a Table, including null, does
            // nothing.
            if (parameter is DalnoFen.Models.Pris.Table table && table != null)
            {
                if(viewModel.ConnectionStringIsValid)
                {
                    viewModel.TablePrimaryKeyFields = await Task.Run(() =>
                    {
                        return viewModel.CommonHelper.GetSqlFieldNames(table.Name);
                    }).ConfigureAwait(false);
                    // Every other picker is fed from TablePrimaryKeyFields as read back after the
                    // assignment. Because of ConfigureAwait(false), these setters may run off the
                    // UI thread.
                    viewModel.TableForeignKeyFields = viewModel.TablePrimaryKeyFields;
                    viewModel.TableIdentityFields = viewModel.TablePrimaryKeyFields;
                    viewModel.TableTaskModificationTimeFields = viewModel.TablePrimaryKeyFields;
                    viewModel.TableTaskIdFieldFields = viewModel.TablePrimaryKeyFields;
                    viewModel.TableSortOrderFields = viewModel.TablePrimaryKeyFields;
                    viewModel.TableWhereClauseFields = viewModel.TablePrimaryKeyFields;
                }
            }
        }
    }
}
