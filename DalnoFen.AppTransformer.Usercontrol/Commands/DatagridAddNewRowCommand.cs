/*
 * Adds a row to the DataGrid given as parameter. Any open edit or pending new row is closed first.
 * The item is then added either by the view itself or, for tables and relations, as a model object
 * built here and passed to AddNewItem. For the transformer view model, the new row is flagged
 * selected and editable and gets the name of the mapping's first table. The row is then committed,
 * selected and scrolled into view.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;

using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.AppTransformer.Usercontrol.ViewModels;

namespace DalnoFen.AppTransformer.Usercontrol.Commands
{
    /// <summary>
    /// The view model passed to the constructor only decides which kind of item is created and
    /// whether the transformer defaults are applied.
    /// </summary>
    public class DatagridAddNewRowCommand : ICommand
    {
        //Summary
        // parameter type = System.Windows.Controls.DataGrid
        //Summary

        readonly
        object viewModel;

        public DatagridAddNewRowCommand(object viewModel)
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
            DataGrid dataGrid = parameter as DataGrid;
            if (dataGrid != null)
            {
                IEditableCollectionView dataGridListItems = dataGrid.Items;
                // An editable collection view refuses to add while an edit or add transaction is
                // open, so one is closed here: an open edit is cancelled when the view allows it,
                // a pending new item is committed, and otherwise the edit is committed.
                if (dataGridListItems.CanCancelEdit)
                {
                    dataGridListItems.CancelEdit();
                }
                else if (dataGridListItems.IsAddingNew)
                {
                    dataGridListItems.CommitNew();
                }
                else
                {
                    dataGridListItems.CommitEdit();
                }

                // The mapping's tables and relations are lists of interfaces, whose items the view
                // cannot construct, so those rows are created here.
                IEditableCollectionViewAddNewItem addNewItemView = dataGrid.Items;
                object newItem = viewModel is TablesViewModel ? new DalnoFen.Models.Pris.Table() : viewModel is RelationsViewModel ? new DalnoFen.Models.Pris.Relation() : null;
                // The capability checked here matches the add path used on the next line, so a
                // view that cannot add leaves the grid unchanged.
                if (newItem != null ? addNewItemView.CanAddNewItem : dataGridListItems.CanAddNew)
                {
                    _ = newItem != null ? addNewItemView.AddNewItem(newItem) : dataGridListItems.AddNew();
                    if (viewModel is TransformerViewModel)
                    {
                        // After an add, the view's current item is the new row; if it is not a
                        // TransformerItem, no defaults are set.
                        TransformerItem currentItem = dataGrid.Items.CurrentItem as TransformerItem;
                        TransformerViewModel transformerViewModel = viewModel as TransformerViewModel;
                        if (currentItem != null && transformerViewModel != null)
                        {
                            currentItem.IsItemSelected = true;
                            currentItem.IsItemEditable = true;
                            // First() throws when the mapping has no tables, which ends the
                            // command before the commit.
                            currentItem.TableName = transformerViewModel.MainViewModel.PRIS_Mapping.Tables.First().Name;
                        }
                    }
                    dataGridListItems.CommitNew();
                    // The new row is taken to be the last item, so both selection and scrolling
                    // use the final index.
                    dataGrid.SelectedItem = dataGrid.Items[dataGrid.Items.Count - 1];
                    dataGrid.ScrollIntoView(dataGrid.Items[dataGrid.Items.Count - 1]);
                }
            }
        }
    }
}
