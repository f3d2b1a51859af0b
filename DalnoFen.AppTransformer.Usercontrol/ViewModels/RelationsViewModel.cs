/*
 * Holds the table-name lists and datagrid row commands used on the relations step. When the
 * Relations step is shown in IxtaTo to SQL mode, the navigation controller assigns one shared list
 * of defined table names to both RelationDetailTableNames and RelationMasterTableNames. Every list
 * starts empty, and each setter replaces the list and raises PropertyChanged.
 */
using System.Collections.Generic;
using DalnoFen.AppTransformer.Usercontrol.Commands;
using DalnoFen.Interfaces.Pris;
using System.Windows.Input;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class RelationsViewModel: ViewModelBase
    {
        private List<string> _relationMasterTableNames;
        public List<string> RelationMasterTableNames
        {
            get => _relationMasterTableNames;
            set
            {
                _relationMasterTableNames = value;
                OnPropertyChanged(nameof(RelationMasterTableNames));
            }
        }

        private List<string> _relationDetailTableNames;
        /// <summary>
        /// Assigning only the detail list still notifies bindings on the master list, so views
        /// bound to either one refresh. The navigation controller assigns the same instance to
        /// both.
        /// </summary>
        public List<string> RelationDetailTableNames
        {
            get => _relationDetailTableNames;
            set
            {
                _relationDetailTableNames = value;
                OnPropertyChanged(nameof(RelationDetailTableNames));
              
                //Changes both at the same time
                OnPropertyChanged(nameof(RelationMasterTableNames));
            }
        }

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
        public List<string> DefinedTableNames
        {
            get => _definedTableNames;
            set
            {
                
                    _definedTableNames = value;
                OnPropertyChanged(nameof(DefinedTableNames));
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
        /// The lists are created before the commands, and both datagrid commands get this instance.
        /// TablesViewModel constructs the same command types with itself.
        /// </summary>
        public RelationsViewModel(MainViewModel mainViewModel) : base(mainViewModel)
        {
            RelationMasterTableNames = new List<string>();
            RelationDetailTableNames = new List<string>();
            TableTableNames = new List<string>();
            DefinedTableNames = new List<string>();
            DatagridAddNewRowCommand = new DatagridAddNewRowCommand(this);
            DatagridDeleteRowCommand = new DatagridDeleteRowCommand(this);
        }
    }
}
