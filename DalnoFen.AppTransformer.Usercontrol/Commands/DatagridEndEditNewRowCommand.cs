/*
 * Ends editing in the DataGrid given as parameter by cancelling it, so the open row's changes are
 * discarded instead of committed.
 */
using System;
using System.Windows.Controls;
using System.Windows.Input;

using DalnoFen.AppTransformer.Usercontrol.ViewModels;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    public class DatagridEndEditNewRowCommand : ICommand
    {
        //Summary
        // parameter type = System.Windows.Controls.DataGrid
        //Summary

        private TablesViewModel tablesViewModel;

        public DatagridEndEditNewRowCommand(TablesViewModel tablesViewModel)
        {
            this.tablesViewModel = tablesViewModel;
        }

        public event EventHandler CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// DataGrid.CancelEdit without an argument works at row level, rolling back the open cell
        /// edit and the whole row, including a new row that has not been committed.
        /// </summary>
        public void Execute(object parameter)
        {
            (parameter as DataGrid).CancelEdit();
        }
    }
}
