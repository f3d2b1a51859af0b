/*
 * Keeps the state of a PRIS mapping picker: a check box for creating a new mapping, a combo box of
 * existing mappings, and a check box that marks a mapping as manually edited. The constructor
 * subscribes the class to its own PropertyChanged event, so every property setter feeds one
 * handler that derives the other flags. The setters raise the event even when the value is
 * unchanged, so assignments made inside the handler re-enter it. Choosing an existing mapping
 * validates it against the standard template and overwrites its CreationType. Checking the manual
 * box for a standard-template mapping asks for confirmation in a message box before the mapping is
 * marked Manually.
 */
using DalnoFen.Models.Pris;
using DalnoFen.Types;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace DalnoFen.AppTransformer.Usercontrol.ViewModels
{
    public class PrisMappingSelectorViewModel : ViewModelBase
    {
        /// <summary>
        /// Each backing field is written only through its property, except
        /// _isCreateManualMappingChkBoxChecked, which the warning dialog's No branch resets
        /// directly.
        /// </summary>
        private bool _isCreateNewMappingChkBoxChecked;

        private bool _isPrisMappingSelectorCmbBoxEnabled;

        private bool _isCreateNewMappingChkBoxEnabled;

        private Mapping _selectedPrisMapping;

        private bool _isCreateManualMappingChkBoxEnabled;

        private bool _isCreateManualMappingChkBoxChecked;

        public PrisMappingSelectorViewModel(MainViewModel mainViewModel)
            : base(mainViewModel)
        {
            // This self-subscription drives every cross-property rule below. Without it the
            // setters would only notify the view and no flag would be derived.
            PropertyChanged += PrisMappingSelectorViewModel_PropertyChanged;
        }

        private void PrisMappingSelectorViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The switch dispatches on the literal strings passed to OnPropertyChanged. A property
            // renamed without updating its string here no longer triggers its rule.
            switch (e.PropertyName)
            {
                case "IsCreateNewMappingChkBoxChecked":
                    // Creating a new mapping locks the existing-mapping combo and resets the
                    // manual box. Setting IsCreateManualMappingChkBoxChecked to false re-enters
                    // the handler, and because the new-mapping box is checked, that sets
                    // MainViewModel.PRIS_Mapping.CreationType to StandardTemplate.
                    if (IsCreateNewMappingChkBoxChecked)
                    {
                        IsPrisMappingSelectorCmbBoxEnabled = false;
                        IsCreateManualMappingChkBoxEnabled = true;
                        IsCreateManualMappingChkBoxChecked = false;
                        // With the new-mapping box checked, PreselectMapping clears
                        // SelectedPrisMapping, which re-enters the handler with null and changes
                        // nothing else.
                        PreselectMapping();
                    }
                    else
                    {
                        // Returning to existing mappings selects the most recently modified one.
                        // The SelectedPrisMapping case has already validated it and set its
                        // CreationType before the switch below reads that value.
                        PreselectMapping();
                        IsPrisMappingSelectorCmbBoxEnabled = true;
                        // If no mapping exists, PreselectMapping sets SelectedPrisMapping to null
                        // and the switch below leaves the manual check box as it is.
                        switch (SelectedPrisMapping?.CreationType)
                        {
                            case CreationTypes.Manually:
                                IsCreateManualMappingChkBoxEnabled = false;
                                // Checking the box re-enters the handler. With the new-mapping box
                                // unchecked and a Manually mapping, that only keeps the box
                                // disabled, so no warning appears.
                                IsCreateManualMappingChkBoxChecked = true;
                                break;

                            case CreationTypes.StandardTemplate:
                                IsCreateManualMappingChkBoxEnabled = true;
                                IsCreateManualMappingChkBoxChecked = false;
                                break;

                            default:
                                break;
                        }
                    }
                    break;

                case "IsCreateManualMappingChkBoxChecked":
                    // The backing field equals the property value here, because the setter stores
                    // the value before raising the event.
                    if (IsCreateNewMappingChkBoxChecked && _isCreateManualMappingChkBoxChecked)
                    {
                        // For a new mapping, the confirmation acts on MainViewModel.PRIS_Mapping,
                        // not on SelectedPrisMapping, which PreselectMapping sets to null while
                        // the new-mapping box is checked.
                        ChangeMappingToManualWarning(MainViewModel.PRIS_Mapping);
                    }
                    else if (IsCreateNewMappingChkBoxChecked && !_isCreateManualMappingChkBoxChecked)
                    {
                        MainViewModel.PRIS_Mapping.CreationType = CreationTypes.StandardTemplate;
                    }

                    // For an existing mapping, a Manually mapping just locks the box, while a
                    // StandardTemplate mapping needs confirmation. Unchecking the box for an
                    // existing mapping has no effect in this case.
                    if (!IsCreateNewMappingChkBoxChecked && _isCreateManualMappingChkBoxChecked)
                    {
                        switch (SelectedPrisMapping?.CreationType)
                        {
                            case CreationTypes.Manually:
                                SelectedPrisMapping.CreationType = CreationTypes.Manually;
                                IsCreateManualMappingChkBoxEnabled = false;
                                break;

                            case CreationTypes.StandardTemplate:
                                ChangeMappingToManualWarning(SelectedPrisMapping);
                                break;

                            default:
                                break;
                        }
                    }
                    break;

                case "SelectedPrisMapping":
                    // Null selections are ignored. Otherwise the template check overwrites
                    // whatever CreationType the mapping carried, so a mapping that does not pass
                    // validation becomes Manually each time it is selected.
                    if (SelectedPrisMapping != null)
                    {
                        if (MainViewModel.TemplateHelper.ValidateStandardTemplatePRISMapping(SelectedPrisMapping))
                        {
                            SelectedPrisMapping.CreationType = CreationTypes.StandardTemplate;
                        }
                        else
                        {
                            SelectedPrisMapping.CreationType = CreationTypes.Manually;
                        }

                        // A Manually mapping gets the manual box checked and locked, and a
                        // StandardTemplate mapping gets it unchecked and editable. Setting the box
                        // re-enters the handler's manual-box case.
                        switch (SelectedPrisMapping.CreationType)
                        {
                            case CreationTypes.Manually:
                                IsCreateManualMappingChkBoxEnabled = false;
                                IsCreateManualMappingChkBoxChecked = true;
                                break;

                            case CreationTypes.StandardTemplate:
                                IsCreateManualMappingChkBoxEnabled = true;
                                IsCreateManualMappingChkBoxChecked = false;
                                break;

                            default:
                                break;
                        }
                    }
                    break;
            }
        }

        /// <summary>
        /// Picks the mapping with the latest ModifiedAt. OrderByDescending is stable, so on a tie
        /// the earliest in list order wins. The selection is cleared when the list is empty or the
        /// new-mapping box is checked.
        /// </summary>
        private void PreselectMapping()
        {
            if (MainViewModel.PrisMappings.Count > 0 && !IsCreateNewMappingChkBoxChecked)
            {
                SelectedPrisMapping = MainViewModel.PrisMappings.OrderByDescending(x => x.ModifiedAt).First();
            }
            else
            {
                SelectedPrisMapping = null;
            }
        }

        /// <summary>
        /// Asks before turning a standard-template mapping into a manual one. Yes marks the given
        /// mapping Manually and locks the check box, so the choice cannot be reversed from this
        /// box. No unchecks the box and leaves it editable.
        /// </summary>
        private void ChangeMappingToManualWarning(Mapping mapping)
        {
            var result = MessageBox.Show(
                "Dieses Mapping wird automatisch nach einem definiertem Standard erstellt/erweitert. " +
                "Wenn das Mapping manuell verändert wird, geht dieser Standard unwiederbringlich verloren." +
                "\n\nWollen Sie das Mapping wirklich manuell bearbeiten ?",
                "Mapping manuell bearbeiten", MessageBoxButton.YesNo, MessageBoxImage.Warning);

            if (result == MessageBoxResult.Yes)
            {
                mapping.CreationType = CreationTypes.Manually;
                IsCreateManualMappingChkBoxEnabled = false;
            }
            else if (result == MessageBoxResult.No)
            {
                // Writing the field instead of the property raises no PropertyChanged, so the
                // handler is not entered again for this reset.
                _isCreateManualMappingChkBoxChecked = false;
                IsCreateManualMappingChkBoxEnabled = true;
            }
        }
        /// <summary>
        /// Lets the user set a mapping's CreationType directly: Yes gives Manually, No gives
        /// StandardTemplate, and Cancel or any other result leaves it unchanged. A null mapping
        /// shows no dialog.
        /// </summary>
        internal void ChangeMappingsAutoCreatorCreationType(Mapping mapping)
        {
            if (mapping != null)
            {
                MessageBoxResult result = MessageBox.Show(string.Format("PRIS-Mappping Name ist: {0}\nAktueller AutoCreatorCreationType ist: {1}\nJa = Manually\nNein = StandardTemplate\nAbbrechen",
                    mapping.Name, mapping.CreationType),
                    "Dev AutoCreatorCrea<tionType change", MessageBoxButton.YesNoCancel, MessageBoxImage.Question);

                switch (result)
                {
                    case MessageBoxResult.Yes:
                        mapping.CreationType = CreationTypes.Manually;
                        break;

                    case MessageBoxResult.No:
                        mapping.CreationType = CreationTypes.StandardTemplate;
                        break;

                    case MessageBoxResult.Cancel:
                        break;

                    default:
                        break;
                }
            }
        }

        #region Properties

        /// <summary>
        /// Like every property here, the setter raises PropertyChanged even when the value is
        /// unchanged, so assigning the current value still runs the matching rule in the handler.
        /// </summary>
        public bool IsCreateNewMappingChkBoxChecked
        {
            get
            {
                return _isCreateNewMappingChkBoxChecked;
            }
            set
            {
                _isCreateNewMappingChkBoxChecked = value;
                OnPropertyChanged("IsCreateNewMappingChkBoxChecked");
            }
        }
        public bool IsPrisMappingSelectorCmbBoxEnabled
        {
            get
            {
                return _isPrisMappingSelectorCmbBoxEnabled;
            }
            set
            {
                _isPrisMappingSelectorCmbBoxEnabled = value;
                OnPropertyChanged("IsPrisMappingSelectorCmbBoxEnabled");
            }
        }
        public bool IsCreateNewMappingChkBoxEnabled
        {
            get
            {
                return _isCreateNewMappingChkBoxEnabled;
            }
            set
            {
                _isCreateNewMappingChkBoxEnabled = value;
                OnPropertyChanged("IsCreateNewMappingChkBoxEnabled");
            }
        }
        /// <summary>
        /// Setting this, including to null, runs the SelectedPrisMapping case of the handler, which
        /// can change the mapping's CreationType.
        /// </summary>
        public Mapping SelectedPrisMapping
        {
            get
            {
                return _selectedPrisMapping;
            }
            set
            {
                _selectedPrisMapping = value;
                OnPropertyChanged("SelectedPrisMapping");
            }
        }

        public bool IsCreateManualMappingChkBoxEnabled
        {
            get
            {
                return _isCreateManualMappingChkBoxEnabled;
            }
            set
            {
                _isCreateManualMappingChkBoxEnabled = value;
                OnPropertyChanged("IsCreateManualMappingChkBoxEnabled");
            }
        }
        public bool IsCreateManualMappingChkBoxChecked
        {
            get
            {
                return _isCreateManualMappingChkBoxChecked;
            }
            set
            {
                _isCreateManualMappingChkBoxChecked = value;
                OnPropertyChanged("IsCreateManualMappingChkBoxChecked");
            }
        }

        #endregion
    }
}
