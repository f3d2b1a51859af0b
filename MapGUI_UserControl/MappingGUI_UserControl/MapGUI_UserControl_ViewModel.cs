/*
 * Holds the editable state of the mapping editor and hands its work to helper objects and command
 * classes, each of which receives this instance. Assigning a new Mapping or app through
 * PRIS_Mapping or IxtaToModel passes the load to CommonHelper. The other setters raise
 * PropertyChanged, so the bound view follows every change. The helpers must exist before any
 * setter runs, so the constructor builds them first, then the empty lists, then the commands.
 * Three commands wrap private methods here: a connection-string rebuild, a connection test run off
 * the UI thread behind a progress bar, and a four-step rebuild of the field entries.
 */
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using MapGUI_UserControl.Commands;
using MapGUI_UserControl.Helper;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace MappingGUI_UserControl
{
    /// <summary>
    /// View model of the mapping editor: the mapping and app being edited, the choice lists of
    /// the tabs, the tab and column visibility flags and the commands the view binds to.
    /// </summary>
    public class MapGUI_UserControl_ViewModel : INotifyPropertyChanged
    {
        //===========================================================
        // Private member declarations
        //===========================================================

        private readonly object _mapGUI_UserControlView;
        /// <summary>
        /// Backing field of PRIS_Mapping; its setter compares by reference, so only a different
        /// instance starts a load.
        /// </summary>
        private Mapping _pRIS_Mapping;
        /// <summary>
        /// Backing field of IxtaToModel, the app whose input field names feed FieldSourceNames.
        /// </summary>
        private IxtaTo _ixtaToModel;
        /// <summary>
        /// Not set in the constructor, so CCAccountUserNames is null until a caller assigns a list,
        /// unlike the choice lists below.
        /// </summary>
        private List<string> _cCAccountUserNames;
        private string _sqlConnectionString;
        private bool _connectionStringIsValid;
        private bool _onMappingLoadedIsActive;
        private List<string> _sqlServerNames;
        /// <summary>
        /// An ObservableCollection rather than a List, so items added or removed in place reach a
        /// bound view without the property being assigned again.
        /// </summary>
        private ObservableCollection<string> _sqlServerDatabases;
        // Kept as object, so the class loads where the WPF Visibility type is not at hand.
        private object _dbProgbarVisibility;
        private bool _dbProgBarIsIndeterminate;
        private int _selectedTabItemIndex;
        /// <summary>
        /// Starts false, which matches the setting's default of False; the setter writes each real
        /// change through to the user settings.
        /// </summary>
        private bool _isTabItemExpanderExpanded;
        private bool _pRISMappingIsEditable;
        private bool _isFieldIndexComboBoxEnabled;

        /// <summary>
        /// Flags the view binds to for showing or hiding whole tabs and single grid columns; as
        /// plain bools they all start false.
        /// </summary>
        private bool _isDatabaseTabItemVisible;
        private bool _isTableTabItemVisible;
        private bool _isRelationsTabItemVisible;
        private bool _isFieldTabItemVisible;
        private bool _isTaskTabItemVisible;
        private bool _isStatesTabItemVisible;
        private bool _isUsersTabItemVisible;
        private bool _isDataListTabItemVisible;
        private bool _isTableTaskIdFieldColumnVisible;
        private bool _isTableSortOrderColumnVisible;
        private bool _isTableWhereClauseColumnVisible;
        private bool _isTableExternalDocumentPathColumnVisible;
        private bool _isTableTaskModificationTimeFieldVisible;
        private bool _isFieldUseForTasksColumnVisible;
        private bool _isFieldUseForUpdateColumnVisible;

        /// <summary>
        /// Choice lists offered on the tabs, grouped by their name prefix; each starts as an empty
        /// list created in the constructor.
        /// </summary>
        private List<string> _tableNames;
        private List<string> _tablePrimaryKeyFields;
        private List<string> _tableForeignKeyFields;
        private List<string> _tableIdentityFields;
        private List<string> _tableTaskModificationTimeFields;
        private List<string> _tableTaskIdFieldFields;
        private List<string> _tableSortOrderFields;
        private List<string> _tableWhereClauseFields;
        private List<string> _relationMasterTableNames;
        private List<string> _relationDetailTableNames;
        private List<string> _fieldSourceNames;
        private List<string> _fieldTableNames;
        private List<string> _fieldFieldNames;
        private List<string> _fieldIndexNameNames;
        private List<string> _fieldValuePropertyNames;
        private List<string> _taskTableNames;
        private List<string> _taskIdFieldNames;
        private List<string> _taskAppNameFieldNames;
        private List<string> _taskItemFieldNames;
        private List<string> _taskPropertyFieldNames;
        private List<string> _dataListTableNames;
        private List<string> _dataListValueColumnNames;
        private List<string> _dataListDefaultValueColumnNames;
        private List<string> _dataListDisplayMemberColumnNames;
        private List<string> _dataListSortationOrderColumnNames;
        private List<string> _userCcUserNames;

        //===========================================================
        // Constructors
        //===========================================================

        /// <summary>
        /// Takes the MapGUI_UserControl that shows this view model. The control is passed and kept
        /// as object, so the view model's own logic loads where WPF is not at hand.
        /// </summary>
        public MapGUI_UserControl_ViewModel(object mapGUI_UserControlView)
        {
            // Kept untyped; MapGUI_UserControlView casts it back on each read, and that cast
            // throws InvalidCastException if an object of another type was passed.
            this._mapGUI_UserControlView = mapGUI_UserControlView;

            // Helpers first: the commands and the property setters below call them.
            this.CommonHelper = new CommonHelper(this);
            // Each helper receives this view model and reaches the properties and the other
            // helpers through it; all six exist before any list or command is made.
            this.DatabaseHelper = new DatabaseHelper(this);
            this.FieldHelper = new FieldHelper(this);
            this.StateHelper = new StateHelper(this);
            this.UserHelper = new UserHelper(this);
            this.TabValidationHelper = new TabValidationHelper(this);

            // Lists start empty, never null, because CommonHelper clears them on every mapping load.
            this._sqlServerNames = new List<string>();
            this._sqlServerDatabases = new ObservableCollection<string>();
            this._tableNames = new List<string>();
            this._tablePrimaryKeyFields = new List<string>();
            this._tableForeignKeyFields = new List<string>();
            this._tableIdentityFields = new List<string>();
            this._tableTaskModificationTimeFields = new List<string>();
            this._tableTaskIdFieldFields = new List<string>();
            this._tableSortOrderFields = new List<string>();
            this._tableWhereClauseFields = new List<string>();
            this._relationMasterTableNames = new List<string>();
            this._relationDetailTableNames = new List<string>();
            this._fieldSourceNames = new List<string>();
            this._fieldTableNames = new List<string>();
            this._fieldFieldNames = new List<string>();
            this._fieldIndexNameNames = new List<string>();
            this._fieldValuePropertyNames = new List<string>();
            this._taskTableNames = new List<string>();
            this._taskIdFieldNames = new List<string>();
            this._taskAppNameFieldNames = new List<string>();
            this._taskItemFieldNames = new List<string>();
            this._taskPropertyFieldNames = new List<string>();
            this._dataListTableNames = new List<string>();
            this._dataListValueColumnNames = new List<string>();
            this._dataListDefaultValueColumnNames = new List<string>();
            this._dataListDisplayMemberColumnNames = new List<string>();
            this._dataListSortationOrderColumnNames = new List<string>();
            this._userCcUserNames = new List<string>();

            // Each command class gets this instance so it can read and set the properties and
            // helpers; the commands are created once and never replaced.
            this.UserControlLoadedCommand = new UserControlLoadedCommand(this);
            this.RefreshSqlServerListCommand = new RefreshSqlServerListCommand(this);
            this.RefreshSqlServerDatabasesCommand = new RefreshSqlServerDatabasesCommand(this);
            this.TabControlSelectionChangedCommand = new TabControlSelectionChangedCommand(this);
            this.TablesDataGridSelectionChangedCommand = new TablesDataGridSelectionChangedCommand(this);
            this.TablesExternalDocumentPathButtonClickedCommand = new TablesExternalDocumentPathButtonClickedCommand(this);
            this.DatagridAddNewRowCommand = new DatagridAddNewRowCommand(this);
            this.RevalidateDatagridCommand = new RevalidateDatagridCommand(this);
            this.FieldsDataGridSelectionChangedCommand = new FieldsDataGridSelectionChangedCommand(this);
            this.TaskTableCmbBoxSelectionChangedCommand = new TaskTableCmbBoxSelectionChangedCommand(this);
            this.DataListTableCmbBoxSelectionChangedCommand = new DataListTableCmbBoxSelectionChangedCommand(this);
            // These three wrap private methods of this class in ViewModelCommand, which is always
            // executable.
            this.UpdateConnectionStringCommand = new ViewModelCommand(UpdateConnectionString);
            this.TestSqlConnectionCommand = new ViewModelCommand(TestSqlConnection);
            // Every command property is assigned by this point, so none is null when the view
            // binds to it.
            this.RebuildFieldsMappingCommand = new ViewModelCommand(RebuildFieldsMapping);
        }

        //===========================================================
        // Events
        //===========================================================

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Public, so code outside this class, such as the helpers and commands, can raise change
        /// notifications for values it changed; with no subscriber nothing happens.
        /// </summary>
        public void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Stores and notifies on every call, even when the new value equals the old one; only
        /// PRIS_Mapping, IxtaToModel and IsTabItemExpanderExpanded compare before notifying.
        /// </summary>
        private void Set<T>(ref T field, T value, string propertyName)
        {
            field = value;
            OnPropertyChanged(propertyName);
        }

        //===========================================================
        // Model
        //===========================================================

        public MapGUI_UserControl MapGUI_UserControlView => (MapGUI_UserControl)_mapGUI_UserControlView;

        /// <summary>
        /// The mapping being edited. Setting another instance loads it into the tabs.
        /// </summary>
        public Mapping PRIS_Mapping
        {
            get => _pRIS_Mapping;
            set
            {
                // Compared by reference: Mapping's == compares content.
                if (!ReferenceEquals(_pRIS_Mapping, value))
                {
                    // The field is set before notifying and before OnMappingLoaded, so any code
                    // that reads PRIS_Mapping during the load sees the new instance. Assigning
                    // null over a loaded mapping also counts as a change and runs the load.
                    _pRIS_Mapping = value;
                    OnPropertyChanged("PRIS_Mapping");
                    this.CommonHelper.OnMappingLoaded();
                }
            }
        }

        /// <summary>
        /// The app whose input fields are mapped.
        /// </summary>
        public IxtaTo IxtaToModel
        {
            get => _ixtaToModel;
            set
            {
                // Same reference check as PRIS_Mapping: reassigning the current app does nothing,
                // while any other instance triggers a reload.
                if (!ReferenceEquals(_ixtaToModel, value))
                {
                    _ixtaToModel = value;
                    OnPropertyChanged("IxtaToModel");
                    // Source names are taken from the new app before OnIxtaToLoaded runs, so that
                    // step already sees the refreshed FieldSourceNames.
                    this.FieldSourceNames = this.FieldHelper.GetIxtaToInputFieldNames();
                    this.CommonHelper.OnIxtaToLoaded();
                }
            }
        }

        /// <summary>
        /// The user names of the account, offered on the users tab.
        /// </summary>
        public List<string> CCAccountUserNames
        {
            get => _cCAccountUserNames;
            // Plain Set: assigning a new list notifies the view, while adding names to the current
            // list raises nothing.
            set => Set(ref _cCAccountUserNames, value, "CCAccountUserNames");
        }

        //===========================================================
        // State
        //===========================================================

        public string SqlConnectionString { get => _sqlConnectionString; set => Set(ref _sqlConnectionString, value, "SqlConnectionString"); }

        public bool ConnectionStringIsValid { get => _connectionStringIsValid; set => Set(ref _connectionStringIsValid, value, "ConnectionStringIsValid"); }

        /// <summary>
        /// Read by UpdateConnectionString: while true, edits to the database fields do not rebuild
        /// the connection string.
        /// </summary>
        public bool OnMappingLoadedIsActive { get => _onMappingLoadedIsActive; set => Set(ref _onMappingLoadedIsActive, value, "OnMappingLoadedIsActive"); }

        public List<string> SqlServerNames { get => _sqlServerNames; set => Set(ref _sqlServerNames, value, "SqlServerNames"); }

        /// <summary>
        /// Replacing the collection notifies through PropertyChanged; changing it in place raises
        /// CollectionChanged instead.
        /// </summary>
        public ObservableCollection<string> SqlServerDatabases { get => _sqlServerDatabases; set => Set(ref _sqlServerDatabases, value, "SqlServerDatabases"); }

        /// <summary>
        /// Visibility of the progress bar of the database tab; hidden until a command shows it.
        /// </summary>
        public Visibility DbProgbarVisibility
        {
            // The field starts null, so the type pattern fails and the getter yields Hidden until
            // a value is set; after that the stored value is returned.
            get => _dbProgbarVisibility is Visibility visibility ? visibility : Visibility.Hidden;
            set
            {
                // Assigning boxes the enum into the object field; PropertyChanged is raised even
                // when the value is the same.
                _dbProgbarVisibility = value;
                OnPropertyChanged("DbProgbarVisibility");
            }
        }

        /// <summary>
        /// TestSqlConnection turns this on when it shows the bar and off when it hides it.
        /// </summary>
        public bool DbProgBarIsIndeterminate { get => _dbProgBarIsIndeterminate; set => Set(ref _dbProgBarIsIndeterminate, value, "DbProgBarIsIndeterminate"); }

        public int SelectedTabItemIndex { get => _selectedTabItemIndex; set => Set(ref _selectedTabItemIndex, value, "SelectedTabItemIndex"); }

        public bool IsTabItemExpanderExpanded
        {
            get => _isTabItemExpanderExpanded;
            set
            {
                // Setting the current value does nothing, so the settings file is written only on
                // a real change.
                if (_isTabItemExpanderExpanded != value)
                {
                    _isTabItemExpanderExpanded = value;
                    // The expander state is kept in the user settings, so it survives a restart.
                    global::MapGUI_UserControl.Properties.Settings.Default.IsTabItemExpanderExpanded = value;
                    // Save writes the user-scoped setting at once, before the view is notified.
                    global::MapGUI_UserControl.Properties.Settings.Default.Save();
                    OnPropertyChanged("IsTabItemExpanderExpanded");
                }
            }
        }

        public bool PRISMappingIsEditable { get => _pRISMappingIsEditable; set => Set(ref _pRISMappingIsEditable, value, "PRISMappingIsEditable"); }

        public bool IsFieldIndexComboBoxEnabled { get => _isFieldIndexComboBoxEnabled; set => Set(ref _isFieldIndexComboBoxEnabled, value, "IsFieldIndexComboBoxEnabled"); }

        //===========================================================
        // Tab and column visibility
        //===========================================================

        public bool IsDatabaseTabItemVisible { get => _isDatabaseTabItemVisible; set => Set(ref _isDatabaseTabItemVisible, value, "IsDatabaseTabItemVisible"); }
        public bool IsTableTabItemVisible { get => _isTableTabItemVisible; set => Set(ref _isTableTabItemVisible, value, "IsTableTabItemVisible"); }
        public bool IsRelationsTabItemVisible { get => _isRelationsTabItemVisible; set => Set(ref _isRelationsTabItemVisible, value, "IsRelationsTabItemVisible"); }
        public bool IsFieldTabItemVisible { get => _isFieldTabItemVisible; set => Set(ref _isFieldTabItemVisible, value, "IsFieldTabItemVisible"); }
        public bool IsTaskTabItemVisible { get => _isTaskTabItemVisible; set => Set(ref _isTaskTabItemVisible, value, "IsTaskTabItemVisible"); }
        public bool IsStatesTabItemVisible { get => _isStatesTabItemVisible; set => Set(ref _isStatesTabItemVisible, value, "IsStatesTabItemVisible"); }
        public bool IsUsersTabItemVisible { get => _isUsersTabItemVisible; set => Set(ref _isUsersTabItemVisible, value, "IsUsersTabItemVisible"); }
        public bool IsDataListTabItemVisible { get => _isDataListTabItemVisible; set => Set(ref _isDataListTabItemVisible, value, "IsDataListTabItemVisible"); }
        public bool IsTableTaskIdFieldColumnVisible { get => _isTableTaskIdFieldColumnVisible; set => Set(ref _isTableTaskIdFieldColumnVisible, value, "IsTableTaskIdFieldColumnVisible"); }
        public bool IsTableSortOrderColumnVisible { get => _isTableSortOrderColumnVisible; set => Set(ref _isTableSortOrderColumnVisible, value, "IsTableSortOrderColumnVisible"); }
        public bool IsTableWhereClauseColumnVisible { get => _isTableWhereClauseColumnVisible; set => Set(ref _isTableWhereClauseColumnVisible, value, "IsTableWhereClauseColumnVisible"); }
        public bool IsTableExternalDocumentPathColumnVisible { get => _isTableExternalDocumentPathColumnVisible; set => Set(ref _isTableExternalDocumentPathColumnVisible, value, "IsTableExternalDocumentPathColumnVisible"); }
        public bool IsTableTaskModificationTimeFieldVisible { get => _isTableTaskModificationTimeFieldVisible; set => Set(ref _isTableTaskModificationTimeFieldVisible, value, "IsTableTaskModificationTimeFieldVisible"); }
        public bool IsFieldUseForTasksColumnVisible { get => _isFieldUseForTasksColumnVisible; set => Set(ref _isFieldUseForTasksColumnVisible, value, "IsFieldUseForTasksColumnVisible"); }
        public bool IsFieldUseForUpdateColumnVisible { get => _isFieldUseForUpdateColumnVisible; set => Set(ref _isFieldUseForUpdateColumnVisible, value, "IsFieldUseForUpdateColumnVisible"); }

        //===========================================================
        // Choice lists
        //===========================================================

        public List<string> TableNames { get => _tableNames; set => Set(ref _tableNames, value, "TableNames"); }
        public List<string> TablePrimaryKeyFields { get => _tablePrimaryKeyFields; set => Set(ref _tablePrimaryKeyFields, value, "TablePrimaryKeyFields"); }
        public List<string> TableForeignKeyFields { get => _tableForeignKeyFields; set => Set(ref _tableForeignKeyFields, value, "TableForeignKeyFields"); }
        public List<string> TableIdentityFields { get => _tableIdentityFields; set => Set(ref _tableIdentityFields, value, "TableIdentityFields"); }
        public List<string> TableTaskModificationTimeFields { get => _tableTaskModificationTimeFields; set => Set(ref _tableTaskModificationTimeFields, value, "TableTaskModificationTimeFields"); }
        public List<string> TableTaskIdFieldFields { get => _tableTaskIdFieldFields; set => Set(ref _tableTaskIdFieldFields, value, "TableTaskIdFieldFields"); }
        public List<string> TableSortOrderFields { get => _tableSortOrderFields; set => Set(ref _tableSortOrderFields, value, "TableSortOrderFields"); }
        public List<string> TableWhereClauseFields { get => _tableWhereClauseFields; set => Set(ref _tableWhereClauseFields, value, "TableWhereClauseFields"); }
        public List<string> RelationMasterTableNames { get => _relationMasterTableNames; set => Set(ref _relationMasterTableNames, value, "RelationMasterTableNames"); }
        public List<string> RelationDetailTableNames { get => _relationDetailTableNames; set => Set(ref _relationDetailTableNames, value, "RelationDetailTableNames"); }
        /// <summary>
        /// Also replaced from IxtaToModel's setter with the app's input field names whenever a
        /// different app is assigned.
        /// </summary>
        public List<string> FieldSourceNames { get => _fieldSourceNames; set => Set(ref _fieldSourceNames, value, "FieldSourceNames"); }
        public List<string> FieldTableNames { get => _fieldTableNames; set => Set(ref _fieldTableNames, value, "FieldTableNames"); }
        public List<string> FieldFieldNames { get => _fieldFieldNames; set => Set(ref _fieldFieldNames, value, "FieldFieldNames"); }
        /// <summary>
        /// Filled in place by FieldsDataGridSelectionChangedCommand, partly off the UI thread, so it
        /// is a plain list that the index cell reads when its editor opens.
        /// </summary>
        public List<string> FieldIndexNameNames { get => _fieldIndexNameNames; set => Set(ref _fieldIndexNameNames, value, "FieldIndexNameNames"); }
        public List<string> FieldValuePropertyNames { get => _fieldValuePropertyNames; set => Set(ref _fieldValuePropertyNames, value, "FieldValuePropertyNames"); }
        public List<string> TaskTableNames { get => _taskTableNames; set => Set(ref _taskTableNames, value, "TaskTableNames"); }
        public List<string> TaskIdFieldNames { get => _taskIdFieldNames; set => Set(ref _taskIdFieldNames, value, "TaskIdFieldNames"); }
        public List<string> TaskAppNameFieldNames { get => _taskAppNameFieldNames; set => Set(ref _taskAppNameFieldNames, value, "TaskAppNameFieldNames"); }
        public List<string> TaskItemFieldNames { get => _taskItemFieldNames; set => Set(ref _taskItemFieldNames, value, "TaskItemFieldNames"); }
        public List<string> TaskPropertyFieldNames { get => _taskPropertyFieldNames; set => Set(ref _taskPropertyFieldNames, value, "TaskPropertyFieldNames"); }
        public List<string> DataListTableNames { get => _dataListTableNames; set => Set(ref _dataListTableNames, value, "DataListTableNames"); }
        public List<string> DataListValueColumnNames { get => _dataListValueColumnNames; set => Set(ref _dataListValueColumnNames, value, "DataListValueColumnNames"); }
        public List<string> DataListDefaultValueColumnNames { get => _dataListDefaultValueColumnNames; set => Set(ref _dataListDefaultValueColumnNames, value, "DataListDefaultValueColumnNames"); }
        public List<string> DataListDisplayMemberColumnNames { get => _dataListDisplayMemberColumnNames; set => Set(ref _dataListDisplayMemberColumnNames, value, "DataListDisplayMemberColumnNames"); }
        public List<string> DataListSortationOrderColumnNames { get => _dataListSortationOrderColumnNames; set => Set(ref _dataListSortationOrderColumnNames, value, "DataListSortationOrderColumnNames"); }
        public List<string> UserCcUserNames { get => _userCcUserNames; set => Set(ref _userCcUserNames, value, "UserCcUserNames"); }

        //===========================================================
        // Helpers
        //===========================================================

        internal CommonHelper CommonHelper { get; }
        /// <summary>
        /// Built in the constructor and never replaced; only TabValidationHelper is public, while
        /// the others can be reached only from within this assembly.
        /// </summary>
        internal DatabaseHelper DatabaseHelper { get; }
        internal FieldHelper FieldHelper { get; }
        internal StateHelper StateHelper { get; }
        internal UserHelper UserHelper { get; }
        public TabValidationHelper TabValidationHelper { get; }

        //===========================================================
        // Bindable commands
        //===========================================================

        public ICommand UserControlLoadedCommand { get; }
        public ICommand RefreshSqlServerListCommand { get; }
        public ICommand RefreshSqlServerDatabasesCommand { get; }
        public ICommand TabControlSelectionChangedCommand { get; }
        public ICommand TablesDataGridSelectionChangedCommand { get; }
        public ICommand TablesExternalDocumentPathButtonClickedCommand { get; }
        public ICommand DatagridAddNewRowCommand { get; }
        public ICommand RevalidateDatagridCommand { get; }
        public ICommand FieldsDataGridSelectionChangedCommand { get; }
        public ICommand TaskTableCmbBoxSelectionChangedCommand { get; }
        public ICommand DataListTableCmbBoxSelectionChangedCommand { get; }
        /// <summary>
        /// Rebuilds the connection string from the database fields after the user edited one; given
        /// the password box, it first takes its password, which cannot be bound.
        /// </summary>
        public ICommand UpdateConnectionStringCommand { get; }
        public ICommand TestSqlConnectionCommand { get; }
        /// <summary>
        /// Matches the field entries to the app's input fields: drops entries of removed fields,
        /// adds the new ones and sorts them in app order.
        /// </summary>
        public ICommand RebuildFieldsMappingCommand { get; }

        /// <summary>
        /// Without a mapping or its database settings nothing happens, not even the password copy.
        /// The password is taken before the load check, so during a mapping load the model still
        /// receives it and only the rebuild is held back.
        /// </summary>
        private void UpdateConnectionString(object parameter)
        {
            if (this.PRIS_Mapping?.Database == null)
                return;

            // The password box is the only parameter that changes the model here; any other
            // parameter, including null, leads straight on to the rebuild.
            if (parameter is PasswordBox passwordBox)
                this.PRIS_Mapping.Database.Password = passwordBox.Password;

            // While a mapping loads, its fields are filled one by one; the load rebuilds the string
            // once when it is done.
            if (this.OnMappingLoadedIsActive)
                return;

            // Runs only outside a mapping load and after the password copy above, so the rebuild
            // can use the current password.
            this.DatabaseHelper.UpdateSqlConnectionString();
        }

        /// <summary>
        /// Because the method is async void, Execute returns to the caller as soon as the test
        /// starts; the hide steps run later, after the test completes.
        /// </summary>
        private async void TestSqlConnection(object parameter)
        {
            // Both progress properties are set on the UI thread before the background work starts,
            // so the bar appears at once.
            this.DbProgbarVisibility = Visibility.Visible;
            this.DbProgBarIsIndeterminate = true;

            // Task.Run moves the test off the UI thread, so the window stays responsive and the
            // indeterminate bar keeps moving; the await resumes on the UI thread, where the bar is
            // hidden again.
            await Task.Run(() => this.DatabaseHelper.TestSqlConnection());

            this.DbProgbarVisibility = Visibility.Hidden;
            this.DbProgBarIsIndeterminate = false;
        }

        private void RebuildFieldsMapping(object parameter)
        {
            // With no mapping loaded, there are no field entries to rebuild.
            if (this.PRIS_Mapping == null)
                return;

            // Sorting comes after both removal and addition, so the new entries also land in app
            // order; value assignment runs last, on the final set of entries.
            this.FieldHelper.RemoveFieldsMapItemEntries();
            this.FieldHelper.AddFieldsMapItemEntries();
            this.FieldHelper.SortFieldsMapItemEntries();
            this.FieldHelper.AssignFieldsMapItemValues();
        }

        /// <summary>
        /// Minimal ICommand around a delegate: CanExecute is always true, so bound controls stay
        /// enabled, and Execute passes the binding's CommandParameter straight through.
        /// </summary>
        private sealed class ViewModelCommand : ICommand
        {
            /// <summary>
            /// Fixed at construction; the three instances here wrap UpdateConnectionString,
            /// TestSqlConnection and RebuildFieldsMapping.
            /// </summary>
            private readonly Action<object> execute;

            public ViewModelCommand(Action<object> execute)
            {
                this.execute = execute;
            }

            /// <summary>
            /// Forwarded to CommandManager.RequerySuggested, the usual WPF hook for rechecking
            /// CanExecute; since CanExecute is always true, a recheck changes nothing.
            /// </summary>
            public event EventHandler CanExecuteChanged
            {
                add { CommandManager.RequerySuggested += value; }
                remove { CommandManager.RequerySuggested -= value; }
            }

            public bool CanExecute(object parameter)
            {
                return true;
            }

            public void Execute(object parameter)
            {
                // For UpdateConnectionStringCommand the parameter may be the PasswordBox; the
                // other two wrapped methods ignore it.
                execute(parameter);
            }
        }
    }
}
