/*
 * Tracks whether each tab of the mapping editor holds valid data, and re-applies WPF validation
 * errors across a visual tree. Each computed tab flag's getter re-evaluates the view model's
 * mapping and assigns the result through its own setter. Reading such a property therefore raises
 * PropertyChanged only when the result differs from the stored value. The States, Users and
 * ValueList flags are plain auto-properties that are neither recomputed nor announced.
 */
using MappingGUI_UserControl;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Windows.Data;
using System.Windows.Media;

namespace MapGUI_UserControl.Helper
{
    /// <summary>
    /// Tab valdidation support class
    /// </summary>
    public class TabValidationHelper : INotifyPropertyChanged
    {
        #region P R I V A T E   V A R I A B L E S
        /// <summary>
        /// The view model whose mapping every computed getter reads.
        /// </summary>
        readonly MapGUI_UserControl_ViewModel viewModel;

        /// <summary>
        /// Last computed results. They start false, so the first read of a valid tab changes the
        /// value and raises a notification.
        /// </summary>
        bool _databaseTabItemIsValid;
        bool _tablesTabItemIsValid;
        bool _relationsTabItemIsValid;
        bool _fieldsTabItemIsValid;
        bool _tasksTabItemIsValid;
        #endregion

        #region C O N S T R U C T O R S

        public TabValidationHelper(MapGUI_UserControl_ViewModel viewModel)
        {
            this.viewModel = viewModel;
        }
        #endregion

        #region E V E N T S

        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region P U B L I C   M E T H O D S

        /// <summary>
        /// Visits obj and each of its visual descendants depth-first. For every element reporting
        /// errors, each error is cleared from its binding and then marked on it again.
        /// </summary>
        public void ReMarkInvalid(DependencyObject obj)
        {
            if (Validation.GetHasError(obj))
            {
                // A copy is iterated because ClearInvalid removes entries from the collection that
                // GetErrors returns, and changing it while enumerating it would throw.
                List<ValidationError> errorList = new List<ValidationError>(Validation.GetErrors(obj));
                foreach (ValidationError e in errorList)
                {
                    Validation.ClearInvalid((BindingExpressionBase)e.BindingInError);
                    Validation.MarkInvalid((BindingExpressionBase)e.BindingInError, e);
                }
            }
            // Only visual children are followed, so elements not currently in the visual tree are
            // not reached.
            int count = VisualTreeHelper.GetChildrenCount(obj);
            for (int i = 0; i < count; i++)
            {
                DependencyObject childObj = VisualTreeHelper.GetChild(obj, i);
                ReMarkInvalid(childObj);
            }
        }

        #endregion

        #region P R I V A T E   M E T H O D S

        /// <summary>
        /// Does nothing when there are no subscribers.
        /// </summary>
        internal void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
        #region P U B L I C   P R O P E R T I E S

        public bool DatabaseTabItemIsValid 
        { 
            get 
            {
                // A null at any step, the view model included, counts as valid. For example, a
                // mapping with no Database yields true.
                DatabaseTabItemIsValid = viewModel?.PRIS_Mapping?.Database?.IsValid ?? true;
                return _databaseTabItemIsValid; 
            } 
            set
            {
                if (_databaseTabItemIsValid != value)
                {
                    _databaseTabItemIsValid = value;
                    OnPropertyChanged("DatabaseTabItemIsValid");
                }
            }
        }

        public bool TablesTabItemIsValid
        {
            get
            {
                // All is true for an empty sequence, so a mapping with zero tables counts as
                // valid, as does a missing Tables list.
                TablesTabItemIsValid = viewModel.PRIS_Mapping?.Tables?.All(x => x.IsValid) ?? true;
                return _tablesTabItemIsValid;
            }
            set
            {
                if (_tablesTabItemIsValid != value)
                {
                    _tablesTabItemIsValid = value;
                    OnPropertyChanged("TablesTabItemIsValid");
                }
            }
        }

        public bool RelationsTabItemIsValid
        {
            get
            {
                // Always true, so only the first read can change the flag and notify.
                RelationsTabItemIsValid = true;
                return _relationsTabItemIsValid;
            }
            set
            {
                if (_relationsTabItemIsValid != value)
                {
                    _relationsTabItemIsValid = value;
                    OnPropertyChanged("RelationsTabItemIsValid");
                }
            }
        }

        public bool FieldsTabItemIsValid
        {
            get
            {
                // Valid only if every map item is valid; a null mapping or a null MapItems list
                // gives true.
                FieldsTabItemIsValid = viewModel.PRIS_Mapping?.MapItems?.All(x => x.IsValid) ?? true;
                return _fieldsTabItemIsValid;
            }
            set
            {
                if (_fieldsTabItemIsValid != value)
                {
                    _fieldsTabItemIsValid = value;
                    OnPropertyChanged("FieldsTabItemIsValid");
                }
            }
        }

        public bool TasksTabItemIsValid
        {
            get
            {
                // All three checks must pass, and a missing TaskMapping makes each one true. For
                // example, a valid TaskMapping with one invalid DoneItem yields false.
                TasksTabItemIsValid = (viewModel.PRIS_Mapping?.TaskMapping?.IsValid ?? true)
                                   && (viewModel.PRIS_Mapping?.TaskMapping?.TaskProperties?.All(x => x.IsValid) ?? true)
                                   && (viewModel.PRIS_Mapping?.TaskMapping?.DoneItems?.All(x => x.IsValid) ?? true);
                return _tasksTabItemIsValid;
            }
            set
            {
                if (_tasksTabItemIsValid != value)
                {
                    _tasksTabItemIsValid = value;
                    OnPropertyChanged("TasksTabItemIsValid");
                }
            }
        }

        /// <summary>
        /// Unlike the tabs above, these flags hold whatever was last assigned and raise no change
        /// notification.
        /// </summary>
        public bool StatesTabItemIsValid { get; set; }

        public bool UsersTabItemIsValid { get; set; }

        public bool ValueListTabItemIsValid { get; set; }
        #endregion
    }
}
