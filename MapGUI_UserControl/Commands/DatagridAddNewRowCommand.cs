/*
 * Adds a new row to a DataGrid through the grid's editable collection view and fills in defaults
 * that depend on the current mapping. Any pending edit is cancelled or committed first. The new
 * item is then created, given defaults if it is a MapItem or a Table, committed, and selected and
 * scrolled into view.
 */
using MappingGUI_UserControl;
using System;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Input;

namespace MapGUI_UserControl.Commands
{
    /// <summary>
    /// ICommand that the view model exposes. It receives the target DataGrid as the command
    /// parameter.
    /// </summary>
    public class DatagridAddNewRowCommand : ICommand
    {
        private readonly MapGUI_UserControl_ViewModel viewModel;

        public DatagridAddNewRowCommand(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Re-evaluation is left to WPF's CommandManager, so bound controls re-query CanExecute
        /// whenever it raises RequerySuggested.
        /// </summary>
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
            if (parameter is DataGrid datagrid)
            {
                // An open cell or row edit is ended first, so the view can start a new item.
                IEditableCollectionView view = datagrid.Items;
                if (view.CanCancelEdit)
                    view.CancelEdit();
                else
                    view.CommitEdit();

                if (view.CanAddNew)
                {
                    view.AddNew();
                    if (datagrid.Items.CurrentItem is DalnoFen.Models.Pris.MapItem newMapItem)
                    {
                        // In Result mappings a new MapItem starts with both UseForTasks and
                        // UseForUpdate switched on.
                        if(newMapItem != null && viewModel.PRIS_Mapping.MappingType == DalnoFen.Types.MappingTypes.Result)
                        {
                            newMapItem.UseForTasks = true;
                            newMapItem.UseForUpdate = true;
                        }
                    }
                    else if (datagrid.Items.CurrentItem is DalnoFen.Models.Pris.Table newTable)
                    {
                        // A new Table gets fixed PrimaryKeyField and IdentityField values only
                        // when the mapping's database is flagged IsDatabaseOrganice.
                        if (newTable != null && viewModel.PRIS_Mapping.Database.IsDatabaseOrganice == true)
                        {
                            newTable.PrimaryKeyField = "ID";
                            newTable.IdentityField = "__Org_RecordNo";
                        }
                    }

                    view.CommitNew();
                    // The last entry in Items is selected and brought into view after the commit.
                    datagrid.SelectedItem = datagrid.Items[datagrid.Items.Count - 1];
                    datagrid.ScrollIntoView(datagrid.Items[datagrid.Items.Count - 1]);
                }
            }
        }
    }
}
