/*
 * Holds the tables step's state: SQL table names, defined table names, key and identity field
 * lists, whether the external document path column is shown, and the commands bound to the data
 * grid. The navigation controller replaces TableTableNames with names fetched through CommonHelper
 * whenever the Tables step is shown in either SQL mode. Each setter stores the new value and
 * raises PropertyChanged unconditionally. Bindings therefore refresh when a list is replaced, but
 * not when an existing list is changed in place, since List<string> raises no change events.
 */
using DalnoFen.AppTransformer.Usercontrol.Commands;
using System.Collections.Generic;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class TablesViewModel: ViewModelBase
    {
        /// <summary>
        /// The navigation controller replaces this list as a whole, fetching the names on a worker
        /// thread and assigning the result. In SQL to IxtaTo mode the assignment resumes on the UI
        /// thread; in IxtaTo to SQL mode, which uses ConfigureAwait(false), it may run on a pool
        /// thread.
        /// </summary>
        private List<string> _tableTableNames;
        public List<string> TableTableNames
        {
            get => _tableTableNames;
            set
            {
                _tableTableNames = value;
                OnPropertyChanged(nameof(TableTableNames));
            }
        }

        private List<string> _definedTableNames;
        public List <string> DefinedTableNames
        {
            get => _definedTableNames;
            set
            {
                _definedTableNames = value;
                OnPropertyChanged(nameof(DefinedTableNames));
            }
        }

        /// <summary>
        /// These field-name lists for primary key, foreign key and identity columns start empty
        /// rather than null, like the other lists.
        /// </summary>
        private List<string> _tablePrimaryKeyFields;
        public List<string> TablePrimaryKeyFields
        {
            get => _tablePrimaryKeyFields;
            set
            {
                _tablePrimaryKeyFields = value;
                OnPropertyChanged(nameof(TablePrimaryKeyFields));
            }
        }

        private List<string> _tableForeignKeyFields;
        public List<string> TableForeignKeyFields
        {
            get => _tableForeignKeyFields;
            set
            {
                _tableForeignKeyFields = value;
                OnPropertyChanged(nameof(TableForeignKeyFields));
            }
        }

        private List<string> _tableIdentityFields;
        public List<string> TableIdentityFields
        {
            get => _tableIdentityFields;
            set
            {
                _tableIdentityFields = value;
                OnPropertyChanged(nameof(TableIdentityFields));
            }
        }

        /// <summary>
        /// The constructor sets this to true, so the external document path column is shown until
        /// something sets it to false.
        /// </summary>
        private bool _isTableExternalDocumentPathColumnVisible;
        public bool IsTableExternalDocumentPathColumnVisible
        {
            get => _isTableExternalDocumentPathColumnVisible;
            set
            {
                _isTableExternalDocumentPathColumnVisible = value;
                OnPropertyChanged(nameof(IsTableExternalDocumentPathColumnVisible));
            }
        }

        private ICommand _tablesDataGridSelectionChangedCommand;
        public ICommand TablesDataGridSelectionChangedCommand
        {
            get => _tablesDataGridSelectionChangedCommand;
            set
            {
                _tablesDataGridSelectionChangedCommand = value;
                OnPropertyChanged(nameof(TablesDataGridSelectionChangedCommand));
            }
        }

        private ICommand _datagridAddNewRowCommand;
        public ICommand DatagridAddNewRowCommand
        {
            get => _datagridAddNewRowCommand;
            set
            {
                _datagridAddNewRowCommand = value;
                OnPropertyChanged(nameof(DatagridAddNewRowCommand));
            }
        }

        private ICommand _datagridEndEditNewRowCommand;
        public ICommand DatagridEndEditNewRowCommand
        {
            get => _datagridEndEditNewRowCommand;
            set
            {
                _datagridEndEditNewRowCommand = value;
                OnPropertyChanged(nameof(DatagridEndEditNewRowCommand));
            }
        }

        private ICommand _revalidateDatagridCommand;
        public ICommand RevalidateDatagridCommand
        {
            get => _revalidateDatagridCommand;
            set
            {
                _revalidateDatagridCommand = value;
                OnPropertyChanged(nameof(RevalidateDatagridCommand));
            }
        }

        private ICommand _datagridDeleteRowCommand;
        public ICommand DatagridDeleteRowCommand
        {
            get => _datagridDeleteRowCommand;
            set
            {
                _datagridDeleteRowCommand = value;
                OnPropertyChanged(nameof(DatagridDeleteRowCommand));
            }
        }

        /// <summary>
        /// Every list starts as an empty List&lt;string&gt;, and each datagrid command created here
        /// gets a reference to this view model. RelationsViewModel also constructs
        /// DatagridAddNewRowCommand and DatagridDeleteRowCommand, passing its own instance.
        /// </summary>
        public TablesViewModel(MainViewModel mainViewModel) : base(mainViewModel)
        {
            IsTableExternalDocumentPathColumnVisible = true;
            TableTableNames = new List<string>();
            DefinedTableNames = new List<string>();
            TablePrimaryKeyFields = new List<string>();
            TableForeignKeyFields = new List<string>();
            TableIdentityFields = new List<string>();
            TablesDataGridSelectionChangedCommand = new TablesDataGridSelectionChangedCommand(this);
            DatagridAddNewRowCommand = new DatagridAddNewRowCommand(this);
            DatagridEndEditNewRowCommand = new DatagridEndEditNewRowCommand(this);
            DatagridDeleteRowCommand = new DatagridDeleteRowCommand(this);
        }
    }
}
