/*
 * Loads the name lists that feed the mapping editor's dropdowns, from SQL Server or from the
 * loaded mapping, and sets up the view model whenever a mapping is loaded. OnMappingLoaded is the
 * entry point. It clears the SQL-based lists, corrects the selected tab and sets tab and column
 * visibility. It then tests the connection in the background and fills the table, relation, field,
 * task or data-list lists according to the mapping type. All methods read and write the single
 * view model passed to the constructor, and its OnMappingLoadedIsActive flag, set for the length
 * of a load, silences the error box in GetSqlTableNames.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using DalnoFen.Interfaces.Pris;
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using System.Data;
using System.Data.SqlClient;

namespace MapGUI_UserControl.Helper
{
    internal class CommonHelper
    {
        /// <summary>
        /// Every method works on this view model; SelectStartTabItem and SetTabItemVisibility
        /// dereference PRIS_Mapping without a null check, so they need a loaded mapping.
        /// </summary>
        private readonly MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel;

        public CommonHelper(MappingGUI_UserControl.MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }

        /// <summary>
        /// Returns the table names of the database named by the view model's connection string,
        /// sorted with the default culture-sensitive string comparison. Names carry no schema, so
        /// one name in two schemas appears twice. On any failure the list comes back empty.
        /// </summary>
        internal List<string> GetSqlTableNames()
        {
            List<string> sqlTableNames = new List<string>();

            try
            {
                using (var connection = new SqlConnection(this.viewModel.SqlConnectionString))
                {
                    // Connect to the database then bail out if connection is miss
                    connection.Open();

                    const string query = "SELECT name from sys.databases";
                    using (var command = new SqlCommand(query, connection))
                    {
                        // GetSchema("Tables") returns one row per table with catalog, schema, name
                        // and type columns, so index 2 below picks the table name.
                        if (connection.State == ConnectionState.Open)
                        {
                            // Get the list of tables
                            DataTable schema = connection.GetSchema("Tables");
                            // Store the table names in the class scoped array list of table names
                            sqlTableNames = schema.AsEnumerable()
                                .Select(s => s[2].ToString()).ToList();
                        }
                    }
                }

                sqlTableNames.Sort();
                return sqlTableNames;
            }
            catch (Exception ex)
            {
                // During OnMappingLoaded this runs on a worker thread and again from
                // IsDatabaseOrganice; with the flag set both calls just return an empty list
                // without an error box.
                if (!this.viewModel.OnMappingLoadedIsActive)
                {
                    MessageBox.Show($"Fehler: {ex.Message}", $"Ermittlung der SQL Tabellennamen - {ex.Source}",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                }
                return sqlTableNames;
            }
        }

        /// <summary>
        /// Returns the sorted column names of the user table (type 'U') with this name in any
        /// schema. The name is sent as a parameter rather than spliced into the SQL. A null name
        /// returns an empty list without connecting, and an unknown name yields an empty list from
        /// the query.
        /// </summary>
        internal List<string> GetSqlFieldNames(string tableName)
        {
            List<string> sqlFieldNames = new List<string>();

            if (tableName != null)
            {
                try
                {
                    using (var connection = new SqlConnection(this.viewModel.SqlConnectionString))
                    {
                        // Connect to the database then bail out if connection is miss
                        connection.Open();

                        string query = "select c.name from sys.columns c inner join sys.tables t on t.object_id = c.object_id and t.name = @tableName and t.type = 'U'";
                        using (var command = new SqlCommand(query, connection))
                        {
                            command.Parameters.AddWithValue("@tableName", tableName);
                            using (IDataReader dr = command.ExecuteReader())
                            {
                                while (dr.Read())
                                {
                                    sqlFieldNames.Add(dr[0].ToString());
                                }
                            }
                        }
                    }

                    sqlFieldNames.Sort();
                    return sqlFieldNames;
                }
                catch (Exception ex)
                {
                    // Unlike GetSqlTableNames, errors here are always shown, and the list returned
                    // holds whatever names were read before the failure, unsorted.
                    MessageBox.Show($"Fehler: {ex.Message}", $"Ermittlung der SQL Feldnamen - {ex.Source}",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                    return sqlFieldNames;
                }
            }

            return sqlFieldNames;
        }

        /// <summary>
        /// Collects the Name of each table defined in the mapping, in mapping order and keeping
        /// duplicates, or returns an empty list when there is no mapping or no Tables collection.
        /// It needs no database, so OnMappingLoaded fills the relation, field and task lists from
        /// it even when the connection test failed.
        /// </summary>
        internal List<string> GetDefinedTableNames()
        {
            List<string> definedTableNames = new List<string>();

            if (this.viewModel.PRIS_Mapping?.Tables != null)
            {
                foreach (ITable table in this.viewModel.PRIS_Mapping.Tables)
                {
                    definedTableNames.Add(table.Name);
                }
                return definedTableNames;
            }
            else
            {
                return definedTableNames;
            }
        }

        /// <summary>
        /// Empties the dropdown lists in place on every tab. OnMappingLoaded calls it first, so
        /// lists from the previous mapping do not survive where the new load leaves them unfilled,
        /// for example TableNames when the connection is not valid.
        /// </summary>
        internal void ClearAllCmbBoxSqlBasedValueLists()
        {
            // In the Table Tab
            this.viewModel.TableNames.Clear();
            this.viewModel.TablePrimaryKeyFields.Clear();
            this.viewModel.TableForeignKeyFields.Clear();
            this.viewModel.TableIdentityFields.Clear();
            this.viewModel.TableTaskModificationTimeFields.Clear();
            this.viewModel.TableTaskIdFieldFields.Clear();
            this.viewModel.TableSortOrderFields.Clear();
            this.viewModel.TableWhereClauseFields.Clear();

            // In the Relation Tab
            this.viewModel.RelationMasterTableNames.Clear();
            this.viewModel.RelationDetailTableNames.Clear();

            // In the Field Tab
            this.viewModel.FieldTableNames.Clear();
            this.viewModel.FieldFieldNames.Clear();

            // In the Task Tab
            this.viewModel.TaskTableNames.Clear();
            this.viewModel.TaskIdFieldNames.Clear();
            this.viewModel.TaskAppNameFieldNames.Clear();
            this.viewModel.TaskPropertyFieldNames.Clear();
            this.viewModel.TaskItemFieldNames.Clear();
        }

        /// <summary>
        /// Resets SelectedTabItemIndex to 0 when the current tab does not fit the mapping type.
        /// Result keeps indices up to 3, Task up to 6, DataList only 0 and 7, and any other type is
        /// left to the check below. Example: a Task mapping on index 5 passes the switch, but with
        /// IsTaskMapping false the second check sets it to 0.
        /// </summary>
        internal void SelectStartTabItem()
        {
            switch (this.viewModel.PRIS_Mapping.MappingType)
            {
                case MappingTypes.Result:
                    {
                        if (this.viewModel.SelectedTabItemIndex > 3)
                        {
                            this.viewModel.SelectedTabItemIndex = 0;
                        }
                        break;
                    }
                case MappingTypes.Task:
                    {
                        if (this.viewModel.SelectedTabItemIndex > 6)
                        {
                            this.viewModel.SelectedTabItemIndex = 0;
                        }
                        break;
                    }
                case MappingTypes.DataList:
                    {
                        if (this.viewModel.SelectedTabItemIndex != 7 && this.viewModel.SelectedTabItemIndex != 0)
                        {
                            this.viewModel.SelectedTabItemIndex = 0;
                        }
                        break;
                    }
            }

            // handle the case when all Tab Items are visible, filled with content but 
            // IsTaskMapping it is not checked and TaskTab is the selected Tab Item beyond index 3,
            // because TableTaskIdField, TableWhereClause und TableTaskModificationTimeField only visible in FORMULAR_Mapping
            // so jump to the first Tab Item at index 0
            if (!this.viewModel.PRIS_Mapping.IsTaskMapping)
            {
                if (this.viewModel.SelectedTabItemIndex > 3)
                {
                    this.viewModel.SelectedTabItemIndex = 0;
                }
            }
        }

        /// <summary>
        /// Because this is async void, the caller does not wait: control returns at the first
        /// pending await, while the connection test and table loading finish later on the calling
        /// context.
        /// </summary>
        internal async void OnMappingLoaded()
        {
            this.viewModel.OnMappingLoadedIsActive = true;
            // Invalidated up front so that every SQL step below, each gated on
            // ConnectionStringIsValid, runs only if the flag is true again by the time it is
            // reached.
            this.viewModel.ConnectionStringIsValid = false;
            this.viewModel.OnPropertyChanged("");

            if (this.viewModel.PRIS_Mapping != null)
            {
                this.viewModel.PRIS_Mapping.IsValidatedEnabled = true;

                this.ClearAllCmbBoxSqlBasedValueLists();

                this.SelectStartTabItem();

                this.viewModel.IsTabItemExpanderExpanded =
                    Properties.Settings.Default
                        .IsTabItemExpanderExpanded;

                this.viewModel.PRISMappingIsEditable = true;

                this.viewModel.DatabaseHelper.ClearMappingDatabaseProps();
                this.viewModel.DatabaseHelper.SplitMappingConnectionStringToProps();

                this.SetTabItemVisibility();

                // The connection is tested only when the mapping names a server or a database;
                // otherwise nothing in this method sets ConnectionStringIsValid back, so no SQL
                // lists are loaded.
                if (!string.IsNullOrEmpty(this.viewModel.PRIS_Mapping.Database.ServerName) ||
                    !string.IsNullOrEmpty(this.viewModel.PRIS_Mapping.Database.DatabaseName))
                {
                    // The reference id is captured as a string before the await. If a newer load
                    // replaces or clears PRIS_Mapping while the test runs, the strings differ and
                    // this call stops, leaving the view model to the newer load.
                    var currentMappingRefId = this.viewModel.PRIS_Mapping?.ReferenceId.ToString();
                    // test connection (in a separate thread) ...
                    await Task.Run(() => this.viewModel.DatabaseHelper.TestSqlConnection());

                    //  ... and stop if another mapping has been loaded in the meantime
                    if (this.viewModel.PRIS_Mapping?.ReferenceId.ToString() != currentMappingRefId)
                    {
                        return;
                    }

                    currentMappingRefId = null;
                }

                if (this.viewModel.PRIS_Mapping?.MappingType == MappingTypes.Result ||
                    this.viewModel.PRIS_Mapping?.MappingType == MappingTypes.Task)
                {
                    if (this.viewModel.ConnectionStringIsValid)
                    {
                        // Get the list of SQL table names in a background thread
                        this.viewModel.TableNames =
                            await Task.Run(() => this.viewModel.CommonHelper.GetSqlTableNames());
                    }

                    // Relation and field table lists come from the mapping's own table
                    // definitions, and the master and detail dropdowns are both given the same
                    // list.
                    this.viewModel.RelationMasterTableNames =
                        this.viewModel.CommonHelper
                            .GetDefinedTableNames();
                    this.viewModel.RelationDetailTableNames = this.viewModel
                        .RelationMasterTableNames;

                    // Field map entries are sorted, assigned values and completed for new
                    // mappings, in that order, before the field source names are read.
                    this.viewModel.FieldHelper.SortFieldsMapItemEntries();
                    this.viewModel.FieldHelper.AssignFieldsMapItemValues();
                    this.viewModel.FieldHelper.AssignFieldsMapItemValuesOnNewMapping();
                    this.viewModel.FieldSourceNames =
                        this.viewModel.FieldHelper.GetIxtaToInputFieldNames(); // get the outpu port names of the actual custom app
                    this.viewModel.FieldTableNames = this.viewModel.CommonHelper
                        .GetDefinedTableNames();

                    if (this.viewModel.ConnectionStringIsValid)
                    {
                        // Runs synchronously and opens another connection to read the table names
                        // again; its errors stay silent because the load flag is still set.
                        this.IsDatabaseOrganice();
                    }
                }

                if (this.viewModel.PRIS_Mapping?.MappingType == MappingTypes.Task)
                {
                    // Only an empty or null application name is replaced by the IxtaToModel name;
                    // an existing one is kept.
                    if (string.IsNullOrEmpty(this.viewModel.PRIS_Mapping?.TaskMapping.AppNameValue))
                    {
                        this.viewModel.PRIS_Mapping.TaskMapping.AppNameValue = this.viewModel.IxtaToModel.Name;
                    }

                    this.viewModel.TaskTableNames =
                        this.viewModel.CommonHelper.GetDefinedTableNames();
                    // States gain entries for any missing State names, then user entries are
                    // removed, re-added and sorted, so the sort sees the final set.
                    this.viewModel.StateHelper.CompleteStateMapItemEntries();
                    this.viewModel.UserHelper.RemoveUserMapItemEntries();
                    this.viewModel.UserHelper.AddUserMapItemEntries();
                    this.viewModel.UserHelper.SortUserMapItemEntries();
                }

                if (this.viewModel.PRIS_Mapping?.MappingType == MappingTypes.DataList)
                {
                    if (this.viewModel.ConnectionStringIsValid)
                    {
                        // Get the list of SQL table names in a background thread
                        this.viewModel.DataListTableNames =
                            await Task.Run(() => this.viewModel.CommonHelper.GetSqlTableNames());
                    }
                }

                // The flag is cleared before the connection-string command runs, so any
                // GetSqlTableNames call from here on shows its errors again.
                this.viewModel.OnMappingLoadedIsActive = false;
                this.viewModel.UpdateConnectionStringCommand.Execute(null);
                this.viewModel.OnPropertyChanged("");
                return;
            }

            // With no mapping loaded, editing is disabled, the expander collapses and the database
            // properties are cleared.
            this.viewModel.PRISMappingIsEditable = false;
            this.viewModel.IsTabItemExpanderExpanded = false;

            if (this.viewModel.DatabaseHelper != null)
            {
                this.viewModel.DatabaseHelper.ClearMappingDatabaseProps();
            }

            this.viewModel.OnMappingLoadedIsActive = false;
        }

        /// <summary>
        /// Marks the mapping's database as Organice when both __Org_Documents and __Org_Sessions
        /// are among its table names, matched exactly and case-sensitively, and clears the mark
        /// otherwise. A failed table query yields an empty list and so clears the mark; with no
        /// mapping database nothing changes.
        /// </summary>
        internal void IsDatabaseOrganice()
        {
            List<string> tableNameList = this.GetSqlTableNames();

            if (tableNameList.Contains("__Org_Documents") && tableNameList.Contains("__Org_Sessions"))
            {
                if (this.viewModel.PRIS_Mapping?.Database != null)
                {
                    this.viewModel.PRIS_Mapping.Database.IsDatabaseOrganice = true;
                }
            }
            else
            {
                if (this.viewModel.PRIS_Mapping?.Database != null)
                {
                    this.viewModel.PRIS_Mapping.Database.IsDatabaseOrganice = false;
                }
            }
        }

        internal void OnIxtaToLoaded()
        {
        }

        /// <summary>
        /// Result shows every tab except Task, States and DataList. Task shows every tab except
        /// DataList and turns on the task ID, sort order, modification time and where-clause table
        /// columns while hiding external document path, UseForTasks and UseForUpdate. DataList
        /// shows only the Database and DataList tabs. Any other mapping type leaves every flag as
        /// it was.
        /// </summary>
        internal void SetTabItemVisibility()
        {
            switch (this.viewModel.PRIS_Mapping.MappingType)
            {
                case MappingTypes.Result:
                    {
                        this.viewModel.IsDatabaseTabItemVisible = true;
                        this.viewModel.IsTableTabItemVisible = true;
                        this.viewModel.IsRelationsTabItemVisible = true;
                        this.viewModel.IsFieldTabItemVisible = true;
                        this.viewModel.IsTaskTabItemVisible = false;
                        this.viewModel.IsStatesTabItemVisible = false;
                        this.viewModel.IsUsersTabItemVisible = true;
                        this.viewModel.IsDataListTabItemVisible = false;

                        // Table Tab Properties Column visibilities
                        this.viewModel.IsTableTaskIdFieldColumnVisible = false;
                        this.viewModel.IsTableSortOrderColumnVisible = false;
                        this.viewModel.IsTableTaskModificationTimeFieldVisible = false;
                        this.viewModel.IsTableWhereClauseColumnVisible = false;
                        this.viewModel.IsTableExternalDocumentPathColumnVisible = true;

                        // Field Tab Properties Column Visiblities
                        this.viewModel.IsFieldUseForTasksColumnVisible = true;
                        this.viewModel.IsFieldUseForUpdateColumnVisible = true;

                        break;
                    }
                case MappingTypes.Task:
                    {
                        this.viewModel.IsDatabaseTabItemVisible = true;
                        this.viewModel.IsTableTabItemVisible = true;
                        this.viewModel.IsRelationsTabItemVisible = true;
                        this.viewModel.IsFieldTabItemVisible = true;
                        this.viewModel.IsTaskTabItemVisible = true;
                        this.viewModel.IsStatesTabItemVisible = true;
                        this.viewModel.IsUsersTabItemVisible = true;
                        this.viewModel.IsDataListTabItemVisible = false;

                        // Table Tab Properties Column visibilities
                        this.viewModel.IsTableTaskIdFieldColumnVisible = true;
                        this.viewModel.IsTableSortOrderColumnVisible = true;
                        this.viewModel.IsTableTaskModificationTimeFieldVisible = true;
                        this.viewModel.IsTableWhereClauseColumnVisible = true;
                        this.viewModel.IsTableExternalDocumentPathColumnVisible = false;

                        // Field Tab Properties Column Visiblities
                        this.viewModel.IsFieldUseForTasksColumnVisible = false;
                        this.viewModel.IsFieldUseForUpdateColumnVisible = false;
                        break;
                    }

                case MappingTypes.DataList:
                    {
                        this.viewModel.IsDatabaseTabItemVisible = true;
                        this.viewModel.IsTableTabItemVisible = false;
                        this.viewModel.IsRelationsTabItemVisible = false;
                        this.viewModel.IsFieldTabItemVisible = false;
                        this.viewModel.IsTaskTabItemVisible = false;
                        this.viewModel.IsStatesTabItemVisible = false;
                        this.viewModel.IsUsersTabItemVisible = false;
                        this.viewModel.IsDataListTabItemVisible = true;

                        // Table Tab Properties Column visibilities
                        this.viewModel.IsTableTaskIdFieldColumnVisible = false;
                        this.viewModel.IsTableTaskModificationTimeFieldVisible = false;
                        this.viewModel.IsTableSortOrderColumnVisible = false;
                        this.viewModel.IsTableWhereClauseColumnVisible = false;
                        this.viewModel.IsTableExternalDocumentPathColumnVisible = true;

                        // Field Tab Properties Column Visiblities
                        this.viewModel.IsFieldUseForTasksColumnVisible = true;
                        this.viewModel.IsFieldUseForUpdateColumnVisible = true;

                        break;
                    }
            }
        }
    }
}
