/*
 * Removes the DataGrid's current row. A pending new row is cancelled; otherwise an open edit is
 * cancelled or, where that is not allowed, committed. The current item is then removed through the
 * grid's editable view.
 */
using System;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    public class DatagridDeleteRowCommand : ICommand
    {
        //Summary
        // parameter type = System.Windows.Controls.DataGrid
        //Summary

        readonly
        object viewModel;

        public DatagridDeleteRowCommand(object viewModel)
        {
            this.viewModel = viewModel;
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

        public void Execute(object parameter)
        {
            if (parameter is DataGrid dataGrid)
            {
                IEditableCollectionView dataGridListItems = dataGrid.Items;
                // Unlike the add command, a pending new row is discarded here rather than
                // committed, so an uncommitted new row never reaches the collection.
                if (dataGridListItems.IsAddingNew)
                {
                    dataGridListItems.CancelNew();
                }
                else if (dataGridListItems.CanCancelEdit)
                {
                    dataGridListItems.CancelEdit();
                }
                else
                {
                    dataGridListItems.CommitEdit();
                }

                // Remove is not permitted while an add or edit transaction is open, which is why
                // the steps above close it first.
                dataGridListItems.Remove(dataGrid.CurrentItem);
            }
        }
    }
}
