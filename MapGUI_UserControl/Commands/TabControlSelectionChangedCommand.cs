/*
 * Loads the data each tab of the mapping editor needs when the user switches tabs, chosen by the
 * tab's Name. It remembers the last TabItem object and the name of the last tab it loaded, so
 * repeated selection events for the same tab do nothing. With a valid connection, database-backed
 * tabs fetch table or column names on a worker thread, while others take lists from the view
 * model's helpers. Every real change of selected item ends with a property-change notification on
 * the view model.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using MappingGUI_UserControl;

namespace MapGUI_UserControl.Commands
{
    public class TabControlSelectionChangedCommand : ICommand
    {
        /// <summary>
        /// Last TabItem seen, compared by reference to ignore events that do not change the
        /// selection.
        /// </summary>
        private System.Windows.Controls.TabItem selectedTabItem;
        private readonly MapGUI_UserControl_ViewModel viewModel;
        public TabControlSelectionChangedCommand(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Name of the last tab whose data was loaded. It is updated only when the connection is
        /// valid, so a tab entered with an invalid connection is loaded again on a later visit.
        /// </summary>
        public string selectedTabItemName { get; set; }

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
            if (parameter is System.Windows.Controls.TabControl tabControl)
            {
                // A SelectedItem that is not a TabItem becomes null here; loading is then skipped
                // but the notification below still fires.
                if (selectedTabItem != tabControl.SelectedItem as System.Windows.Controls.TabItem)
                {
                    selectedTabItem = tabControl.SelectedItem as System.Windows.Controls.TabItem;
                    // A different TabItem object with the same Name as the last loaded tab does
                    // not trigger a reload.
                    if (selectedTabItem != null && selectedTabItemName != selectedTabItem.Name)
                    {
                        if (viewModel.ConnectionStringIsValid)
                        {
                            selectedTabItemName = selectedTabItem.Name;
                            switch (selectedTabItemName)
                            {
                                // The Datenbank and Statuswerte tabs need nothing loaded on entry.
                                case "Datenbank":
                                    {
                                        break;
                                    }
                                case "Statuswerte":
                                    {
                                        break;
                                    }
                                case "Tabellen":
                                    {
                                        // After this ConfigureAwait(false), the rest of the
                                        // method, including the notification at the end, may run
                                        // on a thread-pool thread.
                                        viewModel.TableNames = await Task.Run(() =>
                                        {
                                            return viewModel.CommonHelper.GetSqlTableNames();
                                        }).ConfigureAwait(false);

                                        break;
                                    }
                                case "Relationen":
                                    {
                                        // Master and detail pickers both receive the result of one
                                        // synchronous GetDefinedTableNames call.
                                        viewModel.RelationMasterTableNames = viewModel.CommonHelper.GetDefinedTableNames();
                                        viewModel.RelationDetailTableNames = viewModel.RelationMasterTableNames;
                                        break;
                                    }
                                case "Felder":
                                    {
                                        // Both calls run synchronously on the calling thread,
                                        // unlike the database queries of other tabs.
                                        viewModel.FieldSourceNames = viewModel.FieldHelper.GetIxtaToInputFieldNames();
                                        viewModel.FieldTableNames = viewModel.CommonHelper.GetDefinedTableNames();
                                        break;
                                    }
                                case "Aufgabe":
                                    {
                                        viewModel.TaskTableNames = viewModel.CommonHelper.GetDefinedTableNames();
                                        // Task field lists load only if a task table is already
                                        // mapped; otherwise they keep their old contents. The one
                                        // result feeds all four task field pickers.
                                        if (viewModel.PRIS_Mapping.TaskMapping != null && viewModel.PRIS_Mapping.TaskMapping.Table != null)
                                        {
                                            viewModel.TaskIdFieldNames = await Task.Run(() =>
                                            {
                                                return viewModel.CommonHelper.GetSqlFieldNames(viewModel.PRIS_Mapping.TaskMapping.Table);
                                            }).ConfigureAwait(false);

                                            viewModel.TaskAppNameFieldNames = viewModel.TaskIdFieldNames;
                                            viewModel.TaskItemFieldNames = viewModel.TaskIdFieldNames;
                                            viewModel.TaskPropertyFieldNames = viewModel.TaskIdFieldNames;
                                        }
                                        // When task mapping is enabled and no app name is set, the
                                        // app name defaults to IxtaToModel's Name.
                                        if (viewModel.PRIS_Mapping.IsTaskMapping && string.IsNullOrEmpty(viewModel.PRIS_Mapping.TaskMapping.AppNameValue))
                                        {
                                            viewModel.PRIS_Mapping.TaskMapping.AppNameValue = viewModel.IxtaToModel.Name;
                                        }

                                        break;
                                    }
                                case "Benutzer":
                                    {
                                        // A null account list leaves the user picker's names as
                                        // they were.
                                        if (viewModel.CCAccountUserNames != null)
                                        {
                                            viewModel.UserCcUserNames = viewModel.CCAccountUserNames;
                                        }
                                        break;
                                    }
                                case "Werteliste":
                                    {
                                        // Tables load first. If a value-list table is already
                                        // mapped, its columns are then loaded and shared by the
                                        // four column pickers, in the same way as the value-list
                                        // table combo box command.
                                        viewModel.DataListTableNames = await Task.Run(() =>
                                        {
                                            return viewModel.CommonHelper.GetSqlTableNames();
                                        }).ConfigureAwait(false);
                                        if(viewModel.PRIS_Mapping.DataListMapping != null && viewModel.PRIS_Mapping.DataListMapping.DataListTable != null)
                                        {
                                            viewModel.DataListValueColumnNames = await Task.Run(() =>
                                            {
                                                return viewModel.CommonHelper.GetSqlFieldNames(viewModel.PRIS_Mapping.DataListMapping.DataListTable);
                                            }).ConfigureAwait(false);
                                            viewModel.DataListDefaultValueColumnNames = viewModel.DataListValueColumnNames;
                                            viewModel.DataListDisplayMemberColumnNames = viewModel.DataListValueColumnNames;
                                            viewModel.DataListSortationOrderColumnNames = viewModel.DataListValueColumnNames;
                                        }
                                        
                                        break;
                                    }
                                default:
                                    {
                                        break;
                                    }
                            }
                        }
                    }

                    // Raised whenever the selected item changed, even when nothing was loaded or
                    // the connection was invalid.
                    viewModel.OnPropertyChanged("");
                }
            }
        }
    }
}
