/*
 * Reloads the task column pickers when a task table is chosen. If the connection is valid, the
 * table's SQL field names are fetched on a worker thread, and that list is given to the id, app
 * name, item and property pickers.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class TaskTableCmbBoxSelectionChangedCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public TaskTableCmbBoxSelectionChangedCommand(MapGUI_UserControl_ViewModel viewModel)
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
            // A non-string parameter or an invalid connection leaves the four task lists
            // unchanged.
            if (parameter is string taskTable && viewModel.ConnectionStringIsValid)
            {
                viewModel.TaskIdFieldNames = await Task.Run(() =>
                {
                    return viewModel.CommonHelper.GetSqlFieldNames(taskTable);
                }).ConfigureAwait(false);
                // The three pickers read back TaskIdFieldNames; after ConfigureAwait(false) these
                // setters may run on a thread-pool thread.
                viewModel.TaskAppNameFieldNames = viewModel.TaskIdFieldNames;
                viewModel.TaskItemFieldNames = viewModel.TaskIdFieldNames;
                viewModel.TaskPropertyFieldNames = viewModel.TaskIdFieldNames;
            }
        }
    }
}
