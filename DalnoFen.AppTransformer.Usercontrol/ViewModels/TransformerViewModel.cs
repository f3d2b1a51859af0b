/*
 * Backs the transformer data grid by holding the current ITransformerMapping, the value lists and
 * enabled flags for the grid's combo boxes, the grid commands, and a filtered, sorted
 * ICollectionView over the mapping's TransformerItems. The view is built lazily in the
 * TransformerItemsView getter, which attaches OnFilterTransformerItem and a sort on the chosen
 * filter property. When a filter is active, an item must contain the filter text in one
 * TransformerItem property chosen through TransformerItemFilterProperties. In app-to-SQL mode,
 * non-input controls are also hidden, and item selection changes as they are checked. The setters
 * for the mapping, filter text, filter property and non-input flag raise a TransformerItemsView
 * notification so bindings re-read the getter.
 */
using DalnoFen.AppTransformer.Usercontrol.Commands;
using DalnoFen.AppTransformer.Usercontrol.Enumerations;
using DalnoFen.AppTransformer.Usercontrol.TransformHelper;
using DalnoFen.Types;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using static DalnoFen.AppTransformer.Usercontrol.Enumerations.Enumerations;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class TransformerViewModel : ViewModelBase
    {
        /// <summary>
        /// Holds a TransformerItem property name, not a display label. "None", the dictionary value
        /// for no filter, turns off both filtering and sorting.
        /// </summary>
        private string _selectedTransformerItemFilterProperty = "None";

        /// <summary>
        /// Cached default view of the current items collection. The getter compares against it so
        /// the filter and sort are attached only once per collection.
        /// </summary>
        private ICollectionView _transformerItemsView;

        private string _transformerItemsCollectionViewFilterString;

        private Dictionary<string, string> _transformerItemFilterProperties;

        private ITransformerFactoryItem _transformerFactoryItem;

        private ITransformerMapping _transformerMapping;

        private List<string> _formControlTypes;

        private List<string> _fieldDataTypes;

        private List<string> _fieldDataCharacterMaximumLengthTypes;

        private List<string> _tableFieldNames;

        private List<string> _transformerTableNames;

        private bool _isSelectUnselectAllItemsChecked;

        private bool _isSelectUnselectAllItemsEnabled;

        private List<string> _formControlNames;

        private bool _isTransformTableNameCmbBoxEnabled;

        private bool _isTransformFieldNameCmbBoxEnabled;

        private bool _isTransformFieldDataTypeCmbBoxEnabled;

        private bool _isTransformFieldDataCharacterMaximumLengthCmbBoxEnabled;

        private bool _isTransformFormControlNameCmbBoxEnabled;

        private bool _isTransformFormControlLabelCmbBoxEnabled;

        private bool _isTransformFormControlTypeCmbBoxEnabled;

        private bool _isShowNonInputControlsChecked;

        private bool _isTransformResetMappingCommandButtonEnabled;

        private ICommand _transformDataGridSelectUnselectAllItemsCommand;

        private ICommand _transformDataGridSelectionChangedCommand;

        private ICommand _transformRebuildMappingCommand;

        private ICommand _transformerShowNonInputControlsCommand;

        private ICommand _transformResetMappingCommand;

        private ICommand _datagridAddNewRowCommand;

        private ICommand _datagridDeleteRowCommand;

        private ICommand _transformDataGridTableNameSelectionChangedCommand;

        public TransformerViewModel(MainViewModel mainViewModel)
            : base(mainViewModel)
        {
            IsSelectUnselectAllItemsChecked = false;
            TransformerTableNames = new List<string>();
            FormControlNames = new List<string>();
            // Combo box choices come from enum names: every FormControlType name and every
            // System.Data.SqlDbType name.
            FormControlTypes = Enum.GetNames(typeof(FormControlType)).ToList();
            FieldDataTypes = Enum.GetNames(typeof(SqlDbType)).ToList();
            // "Max" is the only preset length choice. The enabled flag for this column's combo
            // box, the select-all box's enabled flag and the reset button flag are not set here
            // and stay false.
            FieldDataCharacterMaximumLengthTypes = new List<string> { "Max" };
            IsTransformTableNameCmbBoxEnabled = true;
            IsTransformFieldNameCmbBoxEnabled = true;
            IsTransformFieldDataTypeCmbBoxEnabled = true;
            IsTransformFormControlNameCmbBoxEnabled = true;
            IsTransformFormControlLabelCmbBoxEnabled = true;
            IsTransformFormControlTypeCmbBoxEnabled = true;
            IsShowNonInputControlsChecked = false;

            // Each command receives this instance so it can read and change the grid state.
            TransformDataGridSelectUnselectAllItemsCommand = new TransformDataGridSelectUnselectAllItemsCommand(this);
            TransformDataGridSelectionChangedCommand = new TransformDataGridSelectionChangedCommand(this);
            TransformRebuildMappingCommand = new TransformRebuildMappingCommand(this);
            TransformerShowNonInputControlsCommand = new TransformerShowNonInputControlsCommand(this);
            TransformResetMappingCommand = new TransformResetMappingCommand(this);
            DatagridAddNewRowCommand = new DatagridAddNewRowCommand(this);
            DatagridDeleteRowCommand = new DatagridDeleteRowCommand(this);
            TransformDataGridTableNameSelectionChangedCommand = new TransformDataGridTableNameSelectionChangedCommand(this);

            // Keys are the labels shown to the user, and values are TransformerItem property
            // names. The values are looked up by reflection in the filter and used as
            // SortDescription paths, so each one except "None" should name a public property.
            TransformerItemFilterProperties = new Dictionary<string, string>()
            {
                { "Kein Filter", "None" },
                { "Baustein-Name", "FormControlName" },
                { "Baustein-Typ", "FormControlType" },
                { "Tabellen-Name", "TableName" },
                { "Spalten-Name", "FieldName" },
                { "Spalten-Datentyp", "FieldDataType" }
            };
        }

        /// <summary>
        /// Reads the mode from TransformSelectorViewModel on every call. Only app-to-SQL adds the
        /// non-input check; every other mode, including unexpected values, uses the text filter
        /// alone.
        /// </summary>
        private bool OnFilterTransformerItem(object element)
        {
            switch (MainViewModel.TransformSelectorViewModel.SelectedTransformDataModeEnumType)
            {
                case TransformDataModeTypes.SqlTable_To_IxtaTo:
                    return OnFilterTransformerItemByFilterString(element);

                case TransformDataModeTypes.IxtaTo_To_SqlTable:
                    return OnFilterTransformerItemByFilterString(element)
                        && OnFilterTransformerItemByShowNonInputFields(element);

                case TransformDataModeTypes.Html_To_IxtaTo:
                    return OnFilterTransformerItemByFilterString(element);

                default:
                    return OnFilterTransformerItemByFilterString(element);
            }
        }
        private bool OnFilterTransformerItemByFilterString(object element)
        {
            // An element that is not a TransformerItem becomes null. It passes when no filter is
            // active and is hidden otherwise.
            TransformerItem item = element as TransformerItem;

            // Filtering is active only with non-empty text and a property name other than null,
            // empty or "None".
            if (!string.IsNullOrEmpty(TransformerItemsCollectionViewFilterString)
                && !string.IsNullOrEmpty(SelectedTransformerItemFilterProperty)
                && SelectedTransformerItemFilterProperty != "None")
            {
                // Reads the named property by reflection and tests its ToString text with the
                // ordinal, case-sensitive Contains. For example, property FieldName with text "Nr"
                // keeps an item whose FieldName is "KundenNr" but hides "kundennr". A property
                // name that does not exist, or a property that holds null, hides the item.
                string propValueToCompare = item?.GetType()?.GetProperty(SelectedTransformerItemFilterProperty)?.GetValue(item)?.ToString();
                if (item != null && propValueToCompare != null && propValueToCompare.Contains(TransformerItemsCollectionViewFilterString))
                {
                    return true;
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// Unlike the text filter, this changes the items it inspects: shown non-input items are
        /// selected when editable, and hidden ones are deselected. These assignments are repeated
        /// on every refresh of the view. Items without a FormControl, and elements that are not
        /// TransformerItems, are always shown.
        /// </summary>
        private bool OnFilterTransformerItemByShowNonInputFields(object element)
        {
            TransformerItem item = element as TransformerItem;

            if (item != null && item.FormControl != null)
            {
                if (item.FormControl.IsInputField)
                {
                    return true;
                }
                // Non-input items appear only while the show-non-input box is checked, read here
                // through MainViewModel.TransformerViewModel.
                if (item.FormControl?.IsInputField == false && MainViewModel.TransformerViewModel.IsShowNonInputControlsChecked)
                {
                    if (item.IsItemEditable)
                    {
                        item.IsItemSelected = true;
                    }
                    return true;
                }
                // The remaining case is a non-input item while the box is unchecked, which is
                // deselected and filtered out.
                if (!item.FormControl.IsInputField && !MainViewModel.TransformerViewModel.IsShowNonInputControlsChecked)
                {
                    item.IsItemSelected = false;
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Collects the names of TransformerItem's public properties typed as string. Because
        /// string is sealed, IsAssignableFrom matches string properties only. Each call returns a
        /// new collection.
        /// </summary>
        private ObservableCollection<string> GetTransformerItemsFilterProperties()
        {
            List<string> transformerItemsProperties = new List<string>();

            // PropertyInfo Array vom T Objekt mit Reflect. holen
            PropertyInfo[] propertyInfos = (typeof(TransformerItem)).GetProperties();

            // Properties in Liste speichern, falls Typ string ist
            foreach (PropertyInfo propInfo in propertyInfos)
            {
                if (typeof(string).IsAssignableFrom(propInfo.PropertyType))
                {
                    transformerItemsProperties.Add(propInfo.Name);
                }
            }
            return new ObservableCollection<string>(transformerItemsProperties);
        }

        #region Properties

        public ICollectionView TransformerItemsView
        {
            get
            {
                // GetDefaultView returns the same view for the same collection, so the check below
                // sees a new view only when the items collection itself has changed. With no
                // mapping, the source is null and the previously cached view, if any, is returned.
                ICollectionView newItemsView = CollectionViewSource.GetDefaultView(TransformerMapping?.TransformerItems);
                if (newItemsView != null && newItemsView != _transformerItemsView)
                {
                    // Assigning through the setter raises a TransformerItemsView notification from
                    // inside the getter. The next read finds the same view and skips this block,
                    // so it does not loop. The filter and the initial sort are attached only here,
                    // once per new view.
                    TransformerItemsView = newItemsView;
                    _transformerItemsView.Filter = new Predicate<object>(OnFilterTransformerItem);

                    if (SelectedTransformerItemFilterProperty != "None")
                    {
                        // The initial sort follows the current filter property, so a newly loaded
                        // mapping keeps the ordering the user chose.
                        TransformerItemsView.SortDescriptions.Add(new SortDescription(SelectedTransformerItemFilterProperty, ListSortDirection.Ascending));
                    }
                }
                return _transformerItemsView;
            }
            set
            {
                _transformerItemsView = value;
                OnPropertyChanged("TransformerItemsView");
            }
        }

        /// <summary>
        /// Every change refreshes the view at once. If no mapping has been loaded,
        /// TransformerItemsView is null and there is nothing to refresh.
        /// </summary>
        public string TransformerItemsCollectionViewFilterString
        {
            get
            {
                return _transformerItemsCollectionViewFilterString;
            }
            set
            {
                _transformerItemsCollectionViewFilterString = value;
                // Notifying TransformerItemsView first makes bindings re-read the getter, which
                // builds the view if the items have changed. Refresh then re-runs the filter over
                // every item, including the selection changes made by the non-input check.
                OnPropertyChanged("TransformerItemsView");
                OnPropertyChanged("TransformerItemsCollectionViewFilterString");
                TransformerItemsView?.Refresh();
            }
        }

        public Dictionary<string, string> TransformerItemFilterProperties
        {
            get
            {
                return _transformerItemFilterProperties;
            }
            set
            {
                _transformerItemFilterProperties = value;
                OnPropertyChanged("TransformerItemFilterProperties");
            }
        }
        /// <summary>
        /// Changing the property clears the old sort and, unless the value is "None", sorts
        /// ascending by the newly chosen property. As with the filter text, without a loaded
        /// view only the value is stored.
        /// </summary>
        public string SelectedTransformerItemFilterProperty
        {
            get
            {
                return _selectedTransformerItemFilterProperty;
            }
            set
            {
                // Re-selecting the same property does nothing, so the existing sort is not cleared
                // and added again.
                if (value != _selectedTransformerItemFilterProperty)
                {
                    _selectedTransformerItemFilterProperty = value;
                    OnPropertyChanged("TransformerItemsView");
                    OnPropertyChanged("SelectedTransformerItemFilterProperty");
                    TransformerItemsView?.SortDescriptions.Clear();
                    if (_selectedTransformerItemFilterProperty != "None")
                    {
                        TransformerItemsView?.SortDescriptions.Add(new SortDescription(SelectedTransformerItemFilterProperty, ListSortDirection.Ascending));
                    }
                }
            }
        }

        public ITransformerFactoryItem TransformerFactoryItem
        {
            get
            {
                return _transformerFactoryItem;
            }
            set
            {
                _transformerFactoryItem = value;
                OnPropertyChanged("TransformerFactoryItem");
            }
        }

        public ITransformerMapping TransformerMapping
        {
            get
            {
                return _transformerMapping;
            }
            set
            {
                _transformerMapping = value;
                // The view notification makes the grid re-read TransformerItemsView, whose getter
                // then builds a filtered view over the new mapping's items.
                OnPropertyChanged("TransformerItemsView");
                OnPropertyChanged("TransformerMapping");
            }
        }

        public List<string> FormControlTypes
        {
            get
            {
                return _formControlTypes;
            }
            set
            {
                _formControlTypes = value;
                OnPropertyChanged("FormControlTypes");
            }
        }

        public List<string> FieldDataTypes
        {
            get
            {
                return _fieldDataTypes;
            }
            set
            {
                _fieldDataTypes = value;
                OnPropertyChanged("FieldDataTypes");
            }
        }

        public List<string> FieldDataCharacterMaximumLengthTypes
        {
            get
            {
                return _fieldDataCharacterMaximumLengthTypes;
            }
            set
            {
                _fieldDataCharacterMaximumLengthTypes = value;
                OnPropertyChanged("FieldDataCharacterMaximumLengthTypes");
            }
        }

        public List<string> TransformerTableNames
        {
            get
            {
                return _transformerTableNames;
            }
            set
            {
                _transformerTableNames = value;
                OnPropertyChanged("TransformerTableNames");
            }
        }

        /// <summary>
        /// The constructor does not initialise TableFieldNames, so it stays null until assigned.
        /// </summary>
        public List<string> TableFieldNames
        {
            get
            {
                return _tableFieldNames;
            }
            set
            {
                _tableFieldNames = value;
                OnPropertyChanged("TableFieldNames");
            }
        }

        public bool IsSelectUnselectAllItemsChecked
        {
            get
            {
                return _isSelectUnselectAllItemsChecked;
            }
            set
            {
                _isSelectUnselectAllItemsChecked = value;
                OnPropertyChanged("IsSelectUnselectAllItemsChecked");
            }
        }
        public bool IsSelectUnselectAllItemsEnabled
        {
            get
            {
                return _isSelectUnselectAllItemsEnabled;
            }
            set
            {
                _isSelectUnselectAllItemsEnabled = value;
                OnPropertyChanged("IsSelectUnselectAllItemsEnabled");
            }
        }

        /// <summary>
        /// Built on every read as an array of all FormControlTypesExtended values in the order
        /// Enum.GetValues returns them; nothing is cached.
        /// </summary>
        public IEnumerable<FormControlTypesExtended> FormControlTypesExtended
        {
            get
            {
                return (FormControlTypesExtended[])Enum.GetValues(typeof(FormControlTypesExtended));
            }
        }

        public List<string> FormControlNames
        {
            get
            {
                return _formControlNames;
            }
            set
            {
                _formControlNames = value;
                OnPropertyChanged("FormControlNames");
            }
        }

        public bool IsTransformTableNameCmbBoxEnabled
        {
            get
            {
                return _isTransformTableNameCmbBoxEnabled;
            }
            set
            {
                _isTransformTableNameCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformTableNameCmbBoxEnabled");
            }
        }
        public bool IsTransformFieldNameCmbBoxEnabled
        {
            get
            {
                return _isTransformFieldNameCmbBoxEnabled;
            }
            set
            {
                _isTransformFieldNameCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformFieldNameCmbBoxEnabled");
            }
        }
        public bool IsTransformFieldDataTypeCmbBoxEnabled
        {
            get
            {
                return _isTransformFieldDataTypeCmbBoxEnabled;
            }
            set
            {
                _isTransformFieldDataTypeCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformFieldDataTypeCmbBoxEnabled");
            }
        }
        public bool IsTransformFieldDataCharacterMaximumLengthCmbBoxEnabled
        {
            get
            {
                return _isTransformFieldDataCharacterMaximumLengthCmbBoxEnabled;
            }
            set
            {
                _isTransformFieldDataCharacterMaximumLengthCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformFieldDataCharacterMaximumLengthCmbBoxEnabled");
            }
        }
        public bool IsTransformFormControlNameCmbBoxEnabled
        {
            get
            {
                return _isTransformFormControlNameCmbBoxEnabled;
            }
            set
            {
                _isTransformFormControlNameCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformFormControlNameCmbBoxEnabled");
            }
        }
        public bool IsTransformFormControlLabelCmbBoxEnabled
        {
            get
            {
                return _isTransformFormControlLabelCmbBoxEnabled;
            }
            set
            {
                _isTransformFormControlLabelCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformFormControlLabelCmbBoxEnabled");
            }
        }
        public bool IsTransformFormControlTypeCmbBoxEnabled
        {
            get
            {
                return _isTransformFormControlTypeCmbBoxEnabled;
            }
            set
            {
                _isTransformFormControlTypeCmbBoxEnabled = value;
                OnPropertyChanged("IsTransformFormControlTypeCmbBoxEnabled");
            }
        }
        /// <summary>
        /// Also raises a notification under the name IsShowNonInputControls. The setter does not
        /// call Refresh, so rows shown or hidden by the non-input check change only when the view
        /// is next refreshed.
        /// </summary>
        public bool IsShowNonInputControlsChecked
        {
            get
            {
                return _isShowNonInputControlsChecked;
            }
            set
            {
                _isShowNonInputControlsChecked = value;
                OnPropertyChanged("TransformerItemsView");
                OnPropertyChanged("IsShowNonInputControlsChecked");
                OnPropertyChanged("IsShowNonInputControls");
            }
        }
        public bool IsTransformResetMappingCommandButtonEnabled
        {
            get
            {
                return _isTransformResetMappingCommandButtonEnabled;
            }
            set
            {
                _isTransformResetMappingCommandButtonEnabled = value;
                OnPropertyChanged("IsTransformResetMappingCommandButtonEnabled");
            }
        }


        #endregion

        #region Commands

        /// <summary>
        /// Each command property is assigned once in the constructor. The setters notify, so a
        /// replacement command would be picked up by its binding.
        /// </summary>
        public ICommand TransformDataGridSelectUnselectAllItemsCommand
        {
            get
            {
                return _transformDataGridSelectUnselectAllItemsCommand;
            }
            set
            {
                _transformDataGridSelectUnselectAllItemsCommand = value;
                OnPropertyChanged("TransformDataGridSelectUnselectAllItemsCommand");
            }
        }
        public ICommand TransformDataGridSelectionChangedCommand
        {
            get
            {
                return _transformDataGridSelectionChangedCommand;
            }
            set
            {
                _transformDataGridSelectionChangedCommand = value;
                OnPropertyChanged("TransformDataGridSelectionChangedCommand");
            }
        }
        public ICommand TransformRebuildMappingCommand
        {
            get
            {
                return _transformRebuildMappingCommand;
            }
            set
            {
                _transformRebuildMappingCommand = value;
                OnPropertyChanged("TransformRebuildMappingCommand");
            }
        }
        public ICommand TransformerShowNonInputControlsCommand
        {
            get
            {
                return _transformerShowNonInputControlsCommand;
            }
            set
            {
                _transformerShowNonInputControlsCommand = value;
                OnPropertyChanged("TransformerShowNonInputControlsCommand");
            }
        }
        public ICommand TransformResetMappingCommand
        {
            get
            {
                return _transformResetMappingCommand;
            }
            set
            {
                _transformResetMappingCommand = value;
                OnPropertyChanged("TransformResetMappingCommand");
            }
        }
        public ICommand DatagridAddNewRowCommand
        {
            get
            {
                return _datagridAddNewRowCommand;
            }
            set
            {
                _datagridAddNewRowCommand = value;
                OnPropertyChanged("DatagridAddNewRowCommand");
            }
        }
        public ICommand DatagridDeleteRowCommand
        {
            get
            {
                return _datagridDeleteRowCommand;
            }
            set
            {
                _datagridDeleteRowCommand = value;
                OnPropertyChanged("DatagridDeleteRowCommand");
            }
        }
        public ICommand TransformDataGridTableNameSelectionChangedCommand
        {
            get
            {
                return _transformDataGridTableNameSelectionChangedCommand;
            }
            set
            {
                _transformDataGridTableNameSelectionChangedCommand = value;
                OnPropertyChanged("TransformDataGridTableNameSelectionChangedCommand");
            }
        }

        #endregion
    }
}
