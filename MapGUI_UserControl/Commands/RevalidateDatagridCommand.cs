/*
 * Command for a mapping DataGrid. When the grid's current item is a real row rather than the
 * new-item placeholder, it looks up that item's DataGridRow container and reads its IsNewItem
 * flag.
 */
using MappingGUI_UserControl;
using System;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace MapGUI_UserControl.Commands
{
    public class RevalidateDatagridCommand : ICommand
    {
        private MapGUI_UserControl_ViewModel viewModel;

        public RevalidateDatagridCommand(MapGUI_UserControl_ViewModel viewModel)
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

        public async void Execute(object parameter)
        {
            var datagrid = parameter as DataGrid;

            // The placeholder row has no data item behind it, so it is excluded before any row
            // lookup.
            if (datagrid.CurrentItem != CollectionView.NewItemPlaceholder)
            {
                // ContainerFromItem returns null when the row is virtualized or not yet generated.
                // The null check below covers that case.
                var currentItemRow = datagrid.ItemContainerGenerator.ContainerFromItem(datagrid.CurrentItem) as DataGridRow;
                if (currentItemRow != null)
                {
                    var isNewItem = currentItemRow.IsNewItem;
                }

            }



        }
    }
}
